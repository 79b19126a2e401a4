''' <summary>
''' Converts whole numbers into German or English words and decimal numbers into French words, and
''' checks whether a key code falls in a fixed range. The German and English paths turn the number
''' into a digit string and cut it into three-digit groups from the right. Each group is spelled by
''' the ThreeDigit, TwoDigit and Digit helpers and then given a scale word from the shared
''' numberwords array. The French path splits the integer part from three decimal places. ConvNumEnt
''' then peels off thousands groups, spelling each through ConvNumCent and ConvNumDizaine, with NzFr
''' blanking the zero word of empty groups before the spacing is cleaned up at the end.
''' </summary>
Module mdInput
#Region "Deutsch/English"
	''' <summary>
	''' Scale words indexed by group position (0 = thousands, 1 = millions, and so on), shared by
	''' the German and English converters; each one refills the array whenever its first entry isn't
	''' that language's word for thousand, so calls that alternate languages reload it every time.
	''' </summary>
	Private numberwords(5) As String

	Public Function IsAlphaNumeric(ByVal KeyCode As Short) As Boolean
		' True for key codes 33 through 99 inclusive; 32 and below and 100 and up give False.
		If KeyCode >= 33 AndAlso KeyCode < 100 Then
			Return True
		Else
			Return False
		End If
	End Function

	<Obsolete("use NumberToWordsDE instead")>
	Public Function NumberToWords(ByVal lNumber As Integer) As String
		Return NumberToWordsDE(lNumber)
	End Function

	Public Function NumberToWordsDE(ByVal lNumber As Integer) As String

		Dim sDigits As String, sNumberWords As String

		If numberwords(0) <> "tausend" Then
			numberwords(0) = "tausend"
			numberwords(1) = "million"
			numberwords(2) = "milliarde"
			numberwords(3) = "billion"
			numberwords(4) = "billiarde"
			numberwords(5) = "trillion"
		End If

		If lNumber < 0 Then lNumber = -lNumber
		' Only the magnitude is spelled; zero and one return standalone forms because the group
		' helpers give an empty string for 0 and the attributive "ein" for 1.
		If lNumber = 0 Then
			Return "null"
		ElseIf lNumber = 1 Then
			Return "eins"
		Else
			sDigits = lNumber
			' pos is the 1-based start of the last group of up to three digits: for 2021, sDigits
			' is "2021", pos becomes 2 and Mid gives "021", spelled "einundzwanzig".
			Dim pos As Integer = Max(Len(sDigits) - 3, 0)
			pos += 1
			Dim i As Integer = 0

			' allerletzte 3 Stellen:
			sNumberWords = ThreeDigit2WordDE(Mid(sDigits, pos, Min(3, Len(sDigits))))

			' Each pass moves pos back by up to three digits, so the leftmost group may be
			' shorter, and i counts passes to pick the scale word; for 2021 the only pass takes
			' "2" with "tausend", giving "zweitausendeinundzwanzig".
			While pos > 1
				Dim ende As Integer = pos
				pos = Max(pos - 3, 1)
				Dim anzahl As Integer = ende - pos

				Dim xx As String = ThreeDigit2WordDE(Mid(sDigits, pos, anzahl))
				Dim sSubfix As String = numberwords(i)

				' A lone one before million or milliarde becomes "eine" and keeps the singular
				' scale word (1000000 gives "einemillion"), while before tausend it stays "ein";
				' any other count pluralises, so a word ending in n gains "en" (millionen) and one
				' ending in e gains "n" (milliarden).
				If xx = "ein" Then
					If i > 0 Then 'immer aber so nicht im Tusendstel
						xx = "eine"
					End If
				ElseIf Right(sSubfix, 1) = "n" Then
					sSubfix += "en"
				ElseIf Right(sSubfix, 1) = "e" Then
					sSubfix += "n"
				End If

				' All-zero groups spell as empty and are dropped together with their scale word,
				' so 1000000 gets no "tausend".
				If xx <> "" Then
					sNumberWords = xx & sSubfix & sNumberWords
				End If
				i += 1
			End While
			NumberToWordsDE = sNumberWords
		End If
	End Function
	'Einer konvertieren
	Private Function Digit2WordDE(ByVal digit As String) As String
		' "0" maps to empty so a zero digit adds nothing to compound words, e.g. "20" gives plain
		' "zwanzig".
		Select Case digit
			Case "0"
				Return ""
			Case "1"
				Return "ein"
			Case "2"
				Return "zwei"
			Case "3"
				Return "drei"
			Case "4"
				Return "vier"
			Case "5"
				Return "fünf"
			Case "6"
				Return "sechs"
			Case "7"
				Return "sieben"
			Case "8"
				Return "acht"
			Case "9"
				Return "neun"
		End Select
	End Function

	'Zwei-stellige Zahlen konvertieren
	Private Function TwoDigit2WordDE(ByVal digits As String) As String

		' Irregular forms come first: "01" gives "eins" rather than "ein", so 1001 ends in "eins",
		' and 11, 12, 16 and 17 don't follow the digit-plus-ending pattern.
		Select Case digits
			Case "01"
				Return "eins"
			Case "11"
				Return "elf"
			Case "12"
				Return "zwölf"
			Case "16"
				Return "sechzehn"
			Case "17"
				Return "siebzehn"

			Case Else
				'Ein-Stellige zahlen speichern
				Dim firstDigit As String = Left(digits, 1)
				Dim secondDigit As String = Right(digits, 1)
				Dim u As String = ""

				' Units come before tens, joined by "und" only when the units digit isn't zero:
				' "45" gives "fünfundvierzig" and "40" gives "vierzig".
				If secondDigit <> "0" Then u = "und" 'Dazwischen das Wort 'und'
				Select Case firstDigit

					Case "0"
						Return Digit2WordDE(secondDigit)

					Case "1"    'insbesonders wörter auf 'zehn'
						' "13" gives "dreizehn" and "10" gives "zehn", because units 0 is empty.
						Return Digit2WordDE(secondDigit) & "zehn"
					Case "2"    'insbesonders wörter auf 'zwanzig'
						Return Digit2WordDE(secondDigit) & u & "zwanzig"
					Case "3"    'insbesonders wörter auf 'dreißig'
						Return Digit2WordDE(secondDigit) & u & "dreißig"
					Case "6"    'insbesonders wörter auf 'sechzig'
						Return Digit2WordDE(secondDigit) & u & "sechzig"
					Case "7"    'insbesonders wörter auf 'siebzig'
						Return Digit2WordDE(secondDigit) & u & "siebzig"
					' Regular tens are units, "und", digit word and "zig", so "98" gives
					' "achtundneunzig".
					Case "4", "5", "8", "9"    'insbesonders wörter auf 'ig'  'format: einerstelle + 'und' + zehnerstelle
						Return Digit2WordDE(secondDigit) & u & Digit2WordDE(firstDigit) & "zig"
				End Select
		End Select
	End Function

	Private Function ThreeDigit2WordDE(ByVal digits As String) As String

		' One- and two-digit strings come only from the leftmost group; a three-digit group with a
		' leading zero drops the hundreds, otherwise "305" gives "dreihundertfünf" via
		' TwoDigit2WordDE("05").
		If Len(digits) = 2 Then
			Return TwoDigit2WordDE(digits)
		ElseIf Len(digits) = 1 Then
			Return Digit2WordDE(Left(digits, 1))
		ElseIf Left(digits, 1) = "0" Then
			Return TwoDigit2WordDE(Mid(digits, 2))
		Else
			Return Digit2WordDE(Left(digits, 1)) & "hundert" & TwoDigit2WordDE(Mid(digits, 2))
		End If
	End Function
#End Region
#Region "Français"
	Public Function NumberToWordsFR(ByVal Nombre As Decimal) As String

		Dim NomUnite As String = ""
		Dim NomCentime As String = ""
		Dim Devise As Long
		Dim Langue As Long
		Dim ZeroCent As Long

		If Nombre < 0 Then Nombre = Math.Abs(Nombre)

		' Ent is the integer part; Cent is the fraction times 1000 rounded to a whole number, so
		' it reads three decimal places: 12.5 gives Cent 500 and 12.005 gives 5.
		Dim Ent As Decimal = Int(Nombre)
		Dim Cent As Long = CInt((Nombre - Ent) * 1000)

		' Integer parts above 999999999999999 return the marker "#TropGrand"; with a fractional
		' part present the limit drops to 9999999999999.99.
		If Cent = 0 Then
			If Ent > 999999999999999.0 Then
				Return "#TropGrand"
			End If
		Else
			If Ent > 9999999999999.99 Then
				Return "#TropGrand"
			End If
		End If

		'Description de la monnaie
		Select Case Devise
			Case 0
				' " virgule " separates the integer words from the fractional words when there is
				' a fraction.
				If Cent > 0 Then NomUnite = " virgule "
			Case 1
				NomUnite = " Euro"
				If Ent >= 1000000 AndAlso Right(Ent, 6) = "000000" Then NomUnite = " d'Euro"
				If Cent > 0 Then NomCentime = NomCentime & " Cent"
				If Cent > 1 Then NomCentime = NomCentime & "s"
			Case 2
				NomUnite = " Dollar"
				If Cent > 0 Then NomCentime = NomCentime & " Cent"
			Case 3
				NomUnite = " €uro"
				If Ent >= 1000000 AndAlso Right(Ent, 6) = "000000" Then NomUnite = " d'€uro"
				If Cent > 0 Then NomCentime = NomCentime & " Cent"
				If Cent > 1 Then NomCentime = NomCentime & "s"
			Case 4
				NomUnite = " Dt"
				If Ent >= 1000000 AndAlso Right(Ent, 6) = "000000" Then NomUnite = " de Dinars Tunisiens"
				If Cent > 0 Then NomCentime = NomCentime & " Millime"
				If Cent > 1 Then NomCentime = NomCentime & "s"
		End Select

		If Ent > 1 AndAlso Devise <> 0 Then NomUnite = NomUnite & "s"

		' Générer la conversion
		NomUnite = NomUnite & " "
		NumberToWordsFR = ""

		' A zero integer part is written as "zéro" here because ConvNumEnt returns an empty string
		' for 0.
		If Ent = 0 Then
			NumberToWordsFR = "zéro " & NomUnite
		Else
			NumberToWordsFR = ConvNumEnt(Ent, Langue) & NomUnite
		End If

		If Cent = 0 Then
			If Devise <> 0 AndAlso ZeroCent = 1 Then
				Select Case Devise
					Case 0 To 3
						NumberToWordsFR = NumberToWordsFR & "zéro Cent"
					Case 4
						NumberToWordsFR = NumberToWordsFR & "zéro Millime"
				End Select
			End If
		Else
			' The fractional digits are spelled as a whole number, so 12.5 becomes "douze virgule
			' cinq cents" before the spacing cleanup.
			NumberToWordsFR = NumberToWordsFR & ConvNumCent(Cent, Langue) & NomCentime
		End If

		' The helpers leave leading, trailing and doubled spaces (ConvNumDizaine returns " un"),
		' so one Replace pass collapses pairs and one space is trimmed from each end, turning
		' "douze virgule  cinq cents" into "douze virgule cinq cents".
		NumberToWordsFR = Replace(NumberToWordsFR, "  ", " ")
		If Left(NumberToWordsFR, 1) = " " Then NumberToWordsFR = Right(NumberToWordsFR, Len(NumberToWordsFR) - 1)
		If Right(NumberToWordsFR, 1) = " " Then NumberToWordsFR = Left(NumberToWordsFR, Len(NumberToWordsFR) - 1)

	End Function

	'*******************************************************************************
	Private Function ConvNumEnt(ByVal Nombre As Decimal, ByVal Langue As Long) As String

		Dim lReste As Decimal
		Dim sRep As String


		' Takes the number apart three digits at a time from the right: units, thousands,
		' millions, milliards, billions. Each stage spells its group, adds the scale word and
		' prepends it to sRep, and returns once both the group and the remaining quotient are
		' zero.
		lReste = Nombre - (CInt(Math.Floor(Nombre / 1000)) * 1000)
		Dim iReste As Long
		Dim dizaines As String
		Dim milliers As Long
		Dim millions As Long
		Dim milliards As Long
		iReste = CInt(lReste)

		' NzFr turns the " zéro" that ConvNumCent gives for 0 into an empty string, so an all-zero
		' group adds nothing; 1000 has empty units.
		sRep = NzFr(ConvNumCent(iReste, Langue))
		Nombre = Int(Nombre / 1000)
		If lReste = 0 AndAlso Nombre = 0 Then
			Return sRep
		End If

		lReste = Nombre - (Int(Nombre / 1000) * 1000)

		If lReste = 0 AndAlso Nombre = 0 Then
			Return sRep
		End If

		milliers = CInt(lReste)
		dizaines = ConvNumCent(milliers, Langue)
		' A thousands group of exactly one is written "mille" without "un", so 1000 becomes
		' "mille"; other counts keep their number word, and "mille" never takes an s.
		Select Case lReste
			Case 0
			Case 1
				dizaines = " mille "
			Case Else
				dizaines = dizaines & " mille "
		End Select

		' With an empty thousands group but nonzero units, "et" goes before the units: 2000005
		' reads "deux millions et cinq".
		If milliers = 0 AndAlso iReste > 0 Then sRep = "et " & sRep
		sRep = NzFr(dizaines) & sRep

		Nombre = Int(Nombre / 1000)
		lReste = Nombre - (Int(Nombre / 1000) * 1000)
		If lReste = 0 AndAlso Nombre = 0 Then
			Return sRep
		End If

		millions = CInt(lReste)
		dizaines = ConvNumCent(millions, Langue)
		' Millions, milliards and billions keep the number word even for one ("un million") and
		' pluralise above one.
		Select Case lReste
			Case 0
			Case 1
				dizaines = dizaines & " million "
			Case Else
				dizaines = dizaines & " millions "
		End Select

		' A lower group of exactly one gets "et" before it once the next higher group is present.
		If milliers = 1 Then sRep = "et " & sRep
		sRep = NzFr(dizaines) & sRep

		Nombre = Int(Nombre / 1000)
		lReste = Nombre - (Int(Nombre / 1000) * 1000)
		If lReste = 0 AndAlso Nombre = 0 Then
			Return sRep
		End If

		milliards = CInt(lReste)
		dizaines = ConvNumCent(milliards, Langue)
		Select Case lReste
			Case 0
			Case 1
				dizaines = dizaines & " milliard "
			Case Else
				dizaines = dizaines & " milliards "
		End Select

		If millions = 1 Then sRep = "et " & sRep
		sRep = NzFr(dizaines) & sRep

		Nombre = Int(Nombre / 1000)
		lReste = Nombre - (Int(Nombre / 1000) * 1000)
		If lReste = 0 AndAlso Nombre = 0 Then
			Return sRep
		End If

		dizaines = ConvNumCent(CInt(lReste), Langue)
		Select Case lReste
			Case 0
			Case 1
				dizaines = dizaines & " billion "
			Case Else
				dizaines = dizaines & " billions "
		End Select

		If milliards = 1 Then sRep = "et " & sRep

		Return NzFr(dizaines) & sRep

	End Function
	'*******************************************************************************
	Private Function ConvNumDizaine(ByVal Nombre As Long, ByVal Langue As Long, ByVal bDec As Boolean) As String

		' Units go up to 19 so the teens, soixante-dix and quatre-vingt-dix series are reached by
		' adding 10 to the units index.
		Dim tDizaine(9) As String
		Dim tUnit(19) As String

		If bDec Then
			tDizaine(0) = "zéro"
		Else
			tDizaine(0) = ""
		End If

		tDizaine(1) = ""
		tDizaine(2) = "vingt"
		tDizaine(3) = "trente"
		tDizaine(4) = "quarante"
		tDizaine(5) = "cinquante"
		tDizaine(6) = "soixante"
		tDizaine(7) = "soixante"
		tDizaine(8) = "quatre-vingt"
		tDizaine(9) = "quatre-vingt"

		' For 0 the units table shrinks to a single "zéro" entry, and with an empty tens slot and
		' a space joiner the result is " zéro", the exact string NzFr tests for.
		If Nombre = 0 Then
			ReDim tUnit(0)
			tUnit(0) = "zéro"
		Else
			tUnit(0) = ""
			tUnit(1) = "un"
			tUnit(2) = "deux"
			tUnit(3) = "trois"
			tUnit(4) = "quatre"
			tUnit(5) = "cinq"
			tUnit(6) = "six"
			tUnit(7) = "sept"
			tUnit(8) = "huit"
			tUnit(9) = "neuf"
			tUnit(10) = "dix"
			tUnit(11) = "onze"
			tUnit(12) = "douze"
			tUnit(13) = "treize"
			tUnit(14) = "quatorze"
			tUnit(15) = "quinze"
			tUnit(16) = "seize"
			tUnit(17) = "dix-sept"
			tUnit(18) = "dix-huit"
			tUnit(19) = "dix-neuf"
		End If

		' Langue 1 uses septante and nonante, and Langue 2 also huitante; those tens then take
		' their units directly instead of adding 10.
		Select Case Langue
			Case 1
				tDizaine(7) = "septante"
				tDizaine(9) = "nonante"
			Case 2
				tDizaine(7) = "septante"
				tDizaine(8) = "huitante"
				tDizaine(9) = "nonante"
		End Select
		Dim dizaine As Integer = CInt(Nombre \ 10)
		Dim unite As Integer = CInt(Nombre - dizaine * 10)

		Dim Et As String = "-"
		' A units digit of one joins with " et " (21 gives "vingt et un"); other digits take a
		' hyphen (22 gives "vingt-deux").
		If unite = 1 Then Et = " et "

		' Tens 0 join with a space, leaving a leading space (" cinq"), and teens add 10 with no
		' joiner; with Langue 0, 71 gives "soixante et onze", 75 "soixante-quinze" and 91
		' "quatre-vingt-onze", and the eighties and nineties use a hyphen even for one, so 81
		' gives "quatre-vingt-un".
		Select Case dizaine
			Case 0
				Et = " "
			Case 1
				unite = unite + 10
				Et = ""
			Case 7
				If Langue = 0 Then
					unite = unite + 10
				End If
			Case 8
				If Langue = 2 Then
				Else
					Et = "-"
				End If
			Case 9
				If Langue = 0 Then
					unite = unite + 10
					Et = "-"
				End If
		End Select
		Dim s As String = tDizaine(dizaine)
		' A plain 80 outside Langue 2 takes a plural s ("quatre-vingts"); 80 with units doesn't.
		If dizaine = 8 AndAlso Langue <> 2 AndAlso unite = 0 Then s = s & "s"

		' An empty units entry adds no joiner, so 20 gives "vingt" and 70 gives "soixante-dix"
		' after the +10.
		If tUnit(unite) <> "" Then s = s & Et & tUnit(unite)

		Return s

	End Function

	Private Function ConvNumCent(ByVal Nombre As Long, ByVal Langue As Long) As String

		Dim tCent(10) As String

		tCent(0) = ""
		tCent(1) = "un"
		tCent(2) = "deux"
		tCent(3) = "trois"
		tCent(4) = "quatre"
		tCent(5) = "cinq"
		tCent(6) = "six"
		tCent(7) = "sept"
		tCent(8) = "huit"
		tCent(9) = "neuf"
		tCent(10) = "dix"

		' Splits the value into a hundreds digit and a 0–99 rest spelled by ConvNumDizaine.
		Dim centaine As Integer = CInt(Math.Floor(Nombre / 100))
		Dim dizaine As Integer = CInt(Nombre - centaine * 100)

		Dim dizainestring As String = ConvNumDizaine(dizaine, Langue, False)

		' One hundred is "cent" without "un"; other hundreds say the digit, and a round value
		' pluralises: 300 gives "trois cents", 305 gives "trois cent  cinq", whose double space
		' NumberToWordsFR collapses.
		Select Case centaine
			Case 0
				Return dizainestring
			Case 1
				If dizaine = 0 Then
					Return "cent"
				Else
					Return "cent" & " " & dizainestring
				End If
			Case Else
				If dizaine = 0 Then
					Return tCent(centaine) & " cents"
				Else
					Return tCent(centaine) & " cent" & " " & dizainestring
				End If
		End Select
	End Function
#End Region
#Region "English"
	Public Function NumberToWordsEN(lNumber As Integer) As String
		If numberwords(0) <> "thousand" Then
			numberwords(0) = "thousand"
			numberwords(1) = "million"
			numberwords(2) = "billion"
			numberwords(3) = "trillion"
			numberwords(4) = "quadrillion"
			numberwords(5) = "quintillion"
		End If

		' Grouping works as in NumberToWordsDE, but words are separated by spaces and scale words
		' never change form.
		If lNumber < 0 Then lNumber = -lNumber
		If lNumber = 0 Then
			NumberToWordsEN = "zero"
		ElseIf lNumber = 1 Then
			NumberToWordsEN = "one"
		Else
			Dim sDigits As String = lNumber
			Dim sNumberWords As String
			' For 2021, mdx is 2 and the last group "021" gives "twenty-one"; then "2" with
			' "thousand" gives "two thousand twenty-one".
			Dim mdx As Integer = Max(Len(sDigits) - 3, 0)
			mdx += 1
			Dim i As Integer = 0

			' allerletzte 3 Stellen:
			sNumberWords = ThreeDigit2WordEN(Mid(sDigits, mdx, Min(3, Len(sDigits))))

			While (mdx > 1)
				Dim ende As Integer = mdx
				mdx = Max(mdx - 3, 1)
				Dim anzahl As Integer = ende - mdx

				Dim xx As String = ThreeDigit2WordEN(Mid(sDigits, mdx, anzahl))
				Dim sSubfix As String = numberwords(i)
				If xx <> "" Then
					' Empty groups are skipped with their scale word; otherwise the group word, a
					' space and the scale word come first, followed by the lower part, with a
					' separating space unless IsEmpty holds for it.
					sNumberWords = xx & " " & sSubfix & If(IsEmpty(sNumberWords), sNumberWords, " " & sNumberWords)
				End If
				i += 1
			End While
			NumberToWordsEN = sNumberWords
		End If
	End Function
	'Einer konvertieren
	Private Function Digit2WordEN(ByVal digit As String) As String
		' "0" gives empty so round tens and hundreds get no units word.
		Select Case digit
			Case "0"
				Return ""
			Case "1"
				Return "one"
			Case "2"
				Return "two"
			Case "3"
				Return "three"
			Case "4"
				Return "four"
			Case "5"
				Return "five"
			Case "6"
				Return "six"
			Case "7"
				Return "seven"
			Case "8"
				Return "eight"
			Case "9"
				Return "nine"
		End Select
	End Function

	'Für " zéro" einen leeren Text zurückgeben, sonst den Text selbst
	Private Function NzFr(ByVal strNb As String) As String

		' Only the exact " zéro" from ConvNumDizaine is blanked, so empty groups vanish from
		' ConvNumEnt while the "zéro " written by NumberToWordsFR stays.
		If strNb = " zéro" Then
			Return ""
		Else
			Return strNb
		End If

	End Function
	'Zwei-stellige Zahlen konvertieren
	Private Function TwoDigit2WordEN(ByVal digits As String) As String

		' Irregular forms are listed: ten to thirteen, fifteen, eighteen, and "01" for a trailing
		' one.
		Select Case digits
			Case "01"
				Return "one"
			Case "10"
				Return "ten"
			Case "11"
				Return "eleven"
			Case "12"
				Return "twelve"
			Case "13"
				Return "thirteen"
			Case "15"
				Return "fifteen"
			Case "18"
				Return "eighteen"
			Case Else

				'Ein-Stellige zahlen speichern
				Dim firstDigit As String = Left(digits, 1)
				Dim secondDigit As String = Right(digits, 1)
				Dim u As String = ""

				' Hyphen only when there is a units word: "42" gives "forty-two", "40" gives
				' "forty".
				If secondDigit <> "0" Then u = "-" 'Dazwischen den Bindestrich
				Select Case firstDigit
					Case "0"
						Return Digit2WordEN(secondDigit)
					Case "1"    'insbesonders wörter auf 'teen'
						' 14, 16, 17 and 19 are built from the digit word and "teen".
						Return Digit2WordEN(secondDigit) & "teen"
					Case "2"    'insbesonders wörter auf 'twenty'
						Return "twenty" & u & Digit2WordEN(secondDigit)
					Case "3"    'insbesonders wörter auf 'thirty'
						Return "thirty" & u & Digit2WordEN(secondDigit)
					Case "4"    'insbesonders wörter auf 'forty'
						Return "forty" & u & Digit2WordEN(secondDigit)
					Case "5"    'insbesonders wörter auf 'fifty'
						Return "fifty" & u & Digit2WordEN(secondDigit)
					Case "8"    'insbesonders wörter auf 'eighty'
						Return "eighty" & u & Digit2WordEN(secondDigit)
					Case "6", "7", "9"    'insbesonders wörter auf 'ty'
						' Regular tens: 67 gives "sixty-seven", 90 gives "ninety".
						Return Digit2WordEN(firstDigit) & "ty" & u & Digit2WordEN(secondDigit)
				End Select
		End Select
	End Function

	Private Function ThreeDigit2WordEN(ByVal digits As String) As String
		' Same branching as ThreeDigit2WordDE, with hundreds written as digit, " hundred " and the
		' rest, so "305" gives "three hundred five".
		If Len(digits) = 2 Then
			Return TwoDigit2WordEN(digits)
		ElseIf Len(digits) = 1 Then
			Return Digit2WordEN(Left(digits, 1))
		ElseIf Left(digits, 1) = "0" Then
			Return TwoDigit2WordEN(Mid(digits, 2))
		Else
			Dim firstpart As String = TwoDigit2WordEN(Mid(digits, 2))
			Return Digit2WordEN(Left(digits, 1)) & " hundred " & firstpart
		End If
	End Function
#End Region
End Module
