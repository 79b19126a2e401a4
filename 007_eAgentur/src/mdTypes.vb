''' <summary>
''' Turns loosely typed values (database fields, user-entered text, boxed numbers) into text, dates,
''' doubles and decimals, with tolerant fallbacks in place of exceptions. Several conversions are
''' handled locally, such as field data and short byte arrays; others are handed to the shared
''' common module. The nullable variants return Nothing for values they cannot convert. Their
''' non-nullable wrappers turn that Nothing into 0 or Date.MinValue. A passed locale, resolved
''' through GetCultureFromLocale or GetNumberFormatInfoFromLocale, switches string parsing to that
''' one format with no fallback. Smaller helpers cover tax rates, UTC shifts and text ranges.
''' </summary>
Public Module mdTypes
    ''' <summary>
    ''' Three-state switch whose Default is 0, so an uninitialised field reads as Default rather
    ''' than On or Off.
    ''' </summary>
    Public Enum enOnOffDefault
        [Default] = 0
        Off = -1
        [On] = 1
    End Enum
#Region "Überflüssiges Zeugs?"
    ''' <summary>
    ''' Detects exponent notation anywhere in the text, e.g. "1.5E+3" or "2e-4", so the converters
    ''' try the Float style first. The current culture's separator is baked in once, when the module
    ''' initialises; later culture changes do not affect it.
    ''' </summary>
    Private doubleFormatRegExp As New System.Text.RegularExpressions.Regex("[0-9\.," + System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator + "]+[Ee][+-]{0,1}[0-9]")

#End Region
    ''' <summary>
    ''' Character span where -1 means unset; both ends must be non-negative to be Valid. EndPos is
    ''' not required to be at least StartPos, so Length can come out negative.
    ''' </summary>
    Public Class clTextRange
        Public Sub New(Optional ByVal StartPos As Integer = -1, Optional ByVal EndPos As Integer = -1)
            Me.StartPos = StartPos
            Me.EndPos = EndPos
        End Sub
        Public Property StartPos As Integer
        Public Property EndPos As Integer
        Public ReadOnly Property Valid As Boolean
            Get
                Return StartPos > -1 AndAlso EndPos > -1
            End Get
        End Property
        ''' <summary>
        ''' Setting moves EndPos relative to StartPos: with StartPos 3 and EndPos 7, Length reads 4,
        ''' and setting it to 2 makes EndPos 5.
        ''' </summary>
        Public Property Length As Integer
            Get
                Return EndPos - StartPos
            End Get
            Set(value As Integer)
                EndPos = StartPos + value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Sehr allgemeine Funktion zum Prüfen auf Empty oder DBNull oder leer stringgleich
    ''' </summary>
    ''' <param name="o"></param>
    ''' <returns>True, wenn null, DBNull und leere strings, False ansonsten</returns>
    ''' <remarks>falls Empty, DBNull, nullstring, leerstring oder Leer-Strings ("   ")</remarks>
    Function IsBad(ByVal o As Object) As Boolean
        Return mimevel.common.mdCommonTypes.IsBad(o)
    End Function
    ''' <summary>
    ''' Inspects at most the first three characters: a digit, a sign or decimal separator followed
    ''' by a digit, or a sign, separator and digit. With a German culture, "-,5" passes; with the
    ''' default invariant culture the separator is ".". The rest of the string is never checked.
    ''' </summary>
    Function IsPossibleNumber(ByVal strNumber As String, Optional oCulture As System.Globalization.CultureInfo = Nothing) As Boolean
        If oCulture Is Nothing Then oCulture = System.Globalization.CultureInfo.InvariantCulture
        Return ((strNumber.Length > 0 AndAlso Char.IsNumber(strNumber(0))) OrElse
                (strNumber.Length > 1 AndAlso mdTools.IsOneOf(CStr(strNumber(0)), "+", "-", CStr(oCulture.NumberFormat.CurrencyDecimalSeparator(0))) AndAlso Char.IsNumber(strNumber(1))) OrElse
                (strNumber.Length > 2 AndAlso mdTools.IsOneOf(CStr(strNumber(0)), "+", "-") AndAlso mdTools.IsOneOf(strNumber(1), oCulture.NumberFormat.CurrencyDecimalSeparator(0)) AndAlso Char.IsNumber(strNumber(2))))
    End Function
    ''' <summary>
    ''' wandelt ein Objekt in Text um
    ''' </summary>
    ''' <param name="oDing">umzuwandelndes Objekt</param>
    ''' <param name="Length">Maximallänge des Rückgabestrings oder kürzer</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function MakeText(ByVal oDing As Object, ByVal Length As Integer) As String
        ' A negative Length means no limit; otherwise the text is cut to at most Length
        ' characters.
        If Length > -1 Then
            Return mdToolsPrivate.Left(MakeText(oDing), Length)
        Else
            Return MakeText(oDing)
        End If
    End Function

    ''' <summary>
    ''' wandelt ein Objekt in Text um
    ''' </summary>
    ''' <param name="oDing">umzuwandelndes Objekt</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Function MakeText(ByVal oDing As Object) As String
        ' Field data uses its own string form. Byte arrays of up to 24 bytes become hex via
        ' clBLOB. Longer arrays, and anything whose hex conversion throws, fall through to the
        ' common conversion.
        If TypeOf oDing Is clRowData.clFieldData Then
            Return CType(oDing, clRowData.clFieldData).ValueString
        Else
            Try
                If TypeOf oDing Is Byte() AndAlso CType(oDing, Byte()).Length <= 24 Then
                    Dim o As New clBLOB(CType(oDing, Byte()))
                    Return o.HexString
                End If
            Catch ex As Exception
                If TypeOf oDing Is Guid Then Return oDing.ToString
            End Try
            Return mimevel.common.mdCommonTypes.MakeText(oDing)
        End If
    End Function

    ''' <summary>
    ''' wandelt ein Objekt in Text um
    ''' </summary>
    ''' <param name="oDing">umzuwandelndes Objekt</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Function MakeTextNullable(ByVal oDing As Object) As String
        If TypeOf oDing Is clRowData.clFieldData Then
            Return CType(oDing, clRowData.clFieldData).ValueStringNullable
        Else
            Return mimevel.common.mdCommonTypes.MakeTextNullable(oDing)
        End If
    End Function

    Function TranslateLfToCrLf(value As String) As String
        ' Converts only when the text contains no CR at all, so text that already has CRLF is not
        ' turned into CR CR LF: "a\nb" becomes "a\r\nb", but mixed text is left alone.
        If value IsNot Nothing AndAlso value.Contains(vbLf) AndAlso Not value.Contains(vbCr) Then
            Return value.Replace(vbLf, vbCrLf)
        Else
            Return value
        End If
    End Function
    Function MakeVal(ByVal oDing As Object) As Double
        If IsBad(oDing) Then Return 0
        Try
            ' VB Val reads the leading number and stops at the first character it cannot use, e.g.
            ' "12abc" gives 12. It always expects "." as the decimal point, whatever the culture.
            Return Val(CStr(oDing))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function MakeInt(ByVal oDing As Object) As Integer
        Return mimevel.common.mdCommonTypes.MakeInt(oDing)
    End Function

    Function MakeIntNullable(ByVal oDing As Object) As Integer?
        Return mimevel.common.mdCommonTypes.MakeIntNullable(oDing)
    End Function

    Function RightNow() As Integer
        ' Milliseconds since local midnight, at most 86,399,999, so it fits in Integer and wraps
        ' to 0 at midnight.
        Return CInt(Now.TimeOfDay.TotalMilliseconds)
    End Function

    ''' <summary> Der Wert, den MakeDate für kein Datum liefert (Date.MinValue).
    ''' </summary>
    Function GetNoDate() As Date
        Return Date.MinValue
    End Function

    Function MakeDate(ByVal ding As Object, Optional locale As Object = Nothing) As Date
        Dim Result As Date? = MakedateNullable(ding, locale)
        If Result IsNot Nothing Then
            Return Result.Value
        Else
            ' Date.MinValue doubles as the no-date marker, matching GetNoDate.
            Return Date.MinValue
        End If
    End Function

    Function MakedateNullable(ByVal ding As Object, Optional locale As Object = Nothing) As Date?
        If IsBad(ding) Then Return Nothing
        If TypeOf ding Is String Then
            Dim str As String = MakeText(ding)
            ' Strings made only of spaces and dots, as left by an empty masked date field, count
            ' as no date.
            If str.Replace(" ", "").Replace(".", "").Length = 0 Then
                Return Nothing
            End If
            ' If the text holds a single-quoted part with at least one character, only that part
            ' is parsed: "x'abc'y" is reduced to "abc".
            Dim iPos1 As Integer = str.IndexOf("'"c)
            Dim iPos2 As Integer = str.LastIndexOf("'"c)
            If iPos1 >= 0 AndAlso iPos2 > iPos1 + 1 Then
                ding = str.Substring(iPos1 + 1, iPos2 - iPos1 - 1)
            End If
            If locale IsNot Nothing Then
                Dim dt As Date
                ' With a locale, the text is parsed only in that culture, allowing surrounding and
                ' inner whitespace. Failure returns Nothing with no fallback to the current
                ' culture.
                If Date.TryParse(ding.ToString, mdTypes.GetCultureFromLocale(locale), Globalization.DateTimeStyles.AllowInnerWhite Or Globalization.DateTimeStyles.AllowLeadingWhite Or Globalization.DateTimeStyles.AllowTrailingWhite, dt) Then
                    Return dt
                Else
                    Return Nothing
                End If
            End If
        End If
        ' Boxed integers are never read as dates.
        If TypeOf ding Is Integer Then Return Nothing
        Dim xxx As String = ding.ToString
        Dim dd As Date = Date.MinValue
        ' Current-culture parse of the text form acts as a gate. The value is then converted with
        ' VB's own cast, and failure there also yields Nothing.
        If Not Date.TryParse(xxx, dd) Then Return Nothing
        Try
            Return CType(ding, Date)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function MakeLong(ByVal v As Object) As Long
        Return mimevel.common.mdCommonTypes.MakeLong(v)
    End Function
    Function MakeDouble(o As Object, Optional locale As Object = Nothing) As Double
        Dim Result As Double? = MakeDoubleNullable(o, locale)
        If Result IsNot Nothing Then
            Return Result.Value
        Else
            Return 0
        End If
    End Function

    Function MakeDoubleNullable(o As Object, Optional locale As Object = Nothing) As Double?
        ' Order of attempts: null, locale-specific string, numeric primitives, Date, Enum, then
        ' several string heuristics. The first that succeeds wins.
        If IsDBNull(o) OrElse IsNothing(o) Then Return Nothing
        Dim d As Double
        If locale IsNot Nothing AndAlso TypeOf o Is String Then
            If (Double.TryParse(CType(o, String), Globalization.NumberStyles.Any, mdTypes.GetNumberFormatInfoFromLocale(locale), d)) Then
                Return d
            Else
                Return Nothing
            End If
        End If
        ' Byte and Boolean are not in this list, so they reach the throw below.
        If TypeOf o Is Double OrElse TypeOf o Is Integer OrElse TypeOf o Is Short OrElse TypeOf o Is Decimal OrElse TypeOf o Is Single OrElse TypeOf o Is Long Then
            Return CDbl(o)
        End If
        If TypeOf o Is Date Then
            ' Dates become their OLE Automation value: whole days in the integer part, time of day
            ' as the fraction.
            Return CDate(o).ToOADate
        End If
        If TypeOf o Is [Enum] Then
            Return CInt(o)
        End If
        If Not (TypeOf o Is String) Then
            Throw New mimevel.common.Exceptions.MimevelException("mdTypes.MakeDouble: Datentyp " & TypeName(o) & " kann nicht behandelt werden!")
        End If
        Dim sText As String = MakeText(o)
        If doubleFormatRegExp.IsMatch(sText) Then
            ' Current culture is tried before invariant. Under a German culture, "1,5E3" parses as
            ' 1500.
            If Double.TryParse(sText, Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, d) OrElse Double.TryParse(sText, Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then
                Return d
            End If
        End If
        ' Style Any allows group separators, so the culture order matters: under a German culture
        ' "1.234" gives 1234, not 1.234.
        If (Double.TryParse(sText, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, d) OrElse Double.TryParse(sText, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d)) Then
            Return d
        End If
        Dim nPos As Integer = sText.IndexOf("/"c)
        ' Fractions are split at the first slash and each side converted recursively: "3/4" gives
        ' 0.75. A slash at position 0 skips this step.
        If nPos > 0 Then Return MakeDouble(ExtensionMethods.Left(sText, nPos)) / MakeDouble(sText.Substring(nPos + 1))
        ' Static, so the expression is built once and reused across calls.
        Static regLeadingNumber As New System.Text.RegularExpressions.Regex("^[0-9,\.]+")
        Dim col = regLeadingNumber.Matches(sText)
        If col.Count > 0 Then
            Dim sPreis As String = CType(col(0), System.Text.RegularExpressions.Capture).ToString
            If Double.TryParse(sPreis, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, d) OrElse Double.TryParse(sPreis, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d) Then
                ' Only the leading digits, commas and dots are parsed, so "12 Stück" gives 12. Any
                ' "%" anywhere divides the result by 100, so "15 %" gives 0.15.
                If sText.Contains("%") Then Return d / 100
                Return d
            End If
        End If
        Return Nothing
    End Function
    Function MakeBool(ByVal o As Object) As Boolean
        Return mimevel.common.mdCommonTypes.MakeBool(o)
    End Function
    ''' <summary>
    ''' Wandelt ein Objekt in Decimal (ehemals Double) um
    ''' </summary>
    ''' <param name="o">umzuwandelndes Objekt</param>
    ''' <returns></returns>
    ''' <remarks>wirft Exceptions bei unmöglichen Umwandlungen</remarks>
    Function MakeDecimal(ByVal o As Object, Optional oLocale As Object = Nothing) As Decimal
        ' Decimals skip all parsing. Nothing and unconvertible input end as 0 through the nullable
        ' variant.
        If TypeOf o Is Decimal Then Return o
        If TypeOf o Is Decimal? Then Return If(CType(o, Decimal?).HasValue, CType(o, Decimal?).Value, 0)
        Dim x As Decimal? = MakeDecimalNullable(o, oLocale)
        If x IsNot Nothing Then
            Return x.Value
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Wandelt ein Objekt in Decimal? (ehemals Double?) um
    ''' </summary>
    ''' <param name="o">umzuwandelndes Objekt</param>
    ''' <returns></returns>
    ''' <remarks>wirft Exceptions bei unmöglichen Umwandlungen</remarks>
    Function MakeDecimalNullable(ByVal o As Object, Optional locale As Object = Nothing, Optional nStringConversionRoundingPrecision As Integer = 10) As Decimal?
        ' Follows the same order as MakeDoubleNullable, but string results are passed through
        ' mdTools.RoundKfmDec with nStringConversionRoundingPrecision (default 10). The locale
        ' path and numeric inputs are not rounded.
        If IsDBNull(o) OrElse IsNothing(o) Then Return Nothing
        Dim d As Decimal
        If locale IsNot Nothing AndAlso TypeOf o Is String Then
            If (Decimal.TryParse(CType(o, String), Globalization.NumberStyles.Any, mdTypes.GetNumberFormatInfoFromLocale(locale), d)) Then
                Return d
            Else
                Return Nothing
            End If
        End If
        If TypeOf o Is Double OrElse TypeOf o Is Integer OrElse TypeOf o Is Short OrElse TypeOf o Is Decimal OrElse TypeOf o Is Single OrElse TypeOf o Is Long Then
            ' NaN and infinite values have no Decimal form, so they yield Nothing instead of
            ' failing in CDec. Decimal and Long pass through Double only for this check.
            If Double.IsNaN(CDbl(o)) OrElse Double.IsInfinity(CDbl(o)) Then Return Nothing
            Return CDec(o)
        End If
        If TypeOf o Is Date Then
            Return CDec(CDate(o).ToOADate)
        End If
        If TypeOf o Is [Enum] Then
            Return CInt(o)
        End If
        If Not (TypeOf o Is String) Then
            Throw New ArgumentException("mdTypes.MakeDecimal: Datentyp " & TypeName(o) & " kann nicht behandelt werden!")
        End If
        Dim sText As String = MakeText(o)
        If doubleFormatRegExp.IsMatch(sText) Then
            If Decimal.TryParse(sText, Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, d) OrElse Decimal.TryParse(sText, Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then
                Return mdTools.RoundKfmDec(d, nStringConversionRoundingPrecision)
            End If
        End If
        If (Decimal.TryParse(sText, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, d) OrElse Decimal.TryParse(sText, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d)) Then
            Return mdTools.RoundKfmDec(d, nStringConversionRoundingPrecision)
        End If
        Dim nPos As Integer = sText.IndexOf("/"c)
        ' Each side goes through MakeDecimal without locale or precision, so an unparsable side
        ' counts as 0 ("abc/2" gives 0). A zero divisor makes Decimal division throw
        ' DivideByZeroException.
        If nPos > 0 Then Return mdTools.RoundKfmDec(MakeDecimal(ExtensionMethods.Left(sText, nPos)) / MakeDecimal(sText.Substring(nPos + 1)), nStringConversionRoundingPrecision)
        Static regLeadingNumber As New System.Text.RegularExpressions.Regex("^[0-9,\.]+")
        Dim col = regLeadingNumber.Matches(sText)
        If col.Count > 0 Then
            Dim sPreis As String = CType(col(0), System.Text.RegularExpressions.Capture).ToString
            If Decimal.TryParse(sPreis, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, d) OrElse Decimal.TryParse(sPreis, Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d) Then
                If sText.Contains("%") Then Return mdTools.RoundKfmDec(d / 100, nStringConversionRoundingPrecision)
                Return mdTools.RoundKfmDec(d, nStringConversionRoundingPrecision)
            End If
        End If
        Return Nothing
    End Function

    Function MakeDecimalGerman(ByVal oValue As Object) As Decimal
        ' The format object takes the locale branch, so strings are parsed only in that format,
        ' with no culture fallback and no rounding.
        Return mdTypes.MakeDecimal(oValue, mdGlobals.NumberFormatGerman)
    End Function

    Function MakeDecimalEnglish(ByVal oValue As Object) As Decimal
        Return mdTypes.MakeDecimal(oValue, mdGlobals.NumberFormatEnglish)
    End Function

    ''' <summary>
    ''' Gibt einen Wert zurück ohne NULL zu sein
    ''' </summary>
    ''' <param name="vValue">Wert, der getestet werden soll</param>
    ''' <param name="vInstead">Wert, der zurückgegeben werden soll, wenn vValue = Null</param>
    ''' <returns>vValue ohne NULL</returns>
    ''' <remarks>
    ''' Anwendung: oDing=IsNullEx(AnyNullableObjectOrNothingStr,"Irgendwas");
    ''' </remarks>
    <Obsolete("Bitte Coalesce() benutzen. Macht dasselbe wie IsNullEx()")>
    Public Function IsNullEx(Of T)(ByVal vValue As T, ByVal vInstead As T) As T
        ' Returns vInstead for Nothing, and for strings whose text form is empty.
        If vValue Is Nothing OrElse (TypeOf vValue Is String AndAlso String.IsNullOrEmpty(MakeText(vValue))) Then
            Return vInstead
        Else
            Return vValue
        End If
    End Function
    ''' <summary>
    ''' Picks a rate by which band the cutoff day falls in, with inclusive upper bounds, so a
    ''' boundary day belongs to the earlier band. Days before the first band throw. In every band
    ''' except the third, bReduced returns 0.07, e.g. 0.19 becomes 0.07.
    ''' </summary>
    Function GetVAT(ByVal dStichtag As Date, Optional bReduced As Boolean = False) As Decimal
        If dStichtag <= #3/31/1998# Then Throw New mimevel.common.Exceptions.MimevelException("GetVAT only valid after 1.4.1998")
        If dStichtag <= #12/31/2006# Then
            If bReduced Then
                Return 0.07D
            Else
                Return 0.16D
            End If
        ElseIf dStichtag <= #6/30/2020# Then
            If bReduced Then
                Return 0.07D
            Else
                Return 0.19D
            End If
        ElseIf dStichtag <= #12/31/2020# Then
            If bReduced Then
                Return 0.05D
            Else
                Return 0.16D
            End If
        Else
            If bReduced Then
                Return 0.07D
            Else
                Return 0.19D
            End If
        End If
    End Function
    Function GetGUID() As String
        ' Default format: 36 characters, lowercase hex in hyphenated groups.
        Return System.Guid.NewGuid.ToString
    End Function
#Region "Datum Hilfs activity"
    ''' <summary>
    ''' Liefert die Differenz zur UTC: UTCBase=LocalTime+UTCDiff
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' z.B. Mitteleuropäische Zeit ist UTC+2
    ''' </remarks>
    Private Function UTCDiff() As Long
        ' Whole-hour difference UTC minus local, taken from the current clock. For a zone two
        ' hours ahead of UTC, it returns -2.
        Return DateDiff(DateInterval.Hour, System.DateTime.Now(), System.DateTime.UtcNow)
    End Function

    Function Local2UTC(ByVal dIn As Date) As Date
        ' Adds the offset and marks the result as UTC: with an offset of -2, a local 14:00 becomes
        ' 12:00 UTC.
        Return New Date(DateAdd(DateInterval.Hour, UTCDiff(), dIn).Ticks, DateTimeKind.Utc)
    End Function
    Function UTC2Local(ByVal dIn As Date) As Date
        ' Subtracts the offset and marks the result as local: the inverse of Local2UTC.
        Return New Date(DateAdd(DateInterval.Hour, -1 * UTCDiff(), dIn).Ticks, DateTimeKind.Local)
    End Function
#End Region
    Public Function StrPtr(ByVal o As Object) As Integer
        Dim gc As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(o, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim iptr As IntPtr = gc.AddrOfPinnedObject()
        Dim i As Integer = iptr.ToInt32
        gc.Free()
        Return i
    End Function
    Private Function LenB(ByVal str As String) As Integer
        Return System.Text.Encoding.Unicode.GetByteCount(str)
    End Function
    ''' <summary>
    ''' Accepts a CultureInfo as is, a culture name string, or an integer culture identifier.
    ''' Nothing returns Nothing, and any other type throws ArgumentException.
    ''' </summary>
    Public Function GetCultureFromLocale(locale As Object) As System.Globalization.CultureInfo
        Dim resultLocale As System.Globalization.CultureInfo = Nothing
        If locale Is Nothing Then Return Nothing
        If TypeOf locale Is System.Globalization.CultureInfo Then
            resultLocale = locale
        ElseIf TypeOf locale Is String Then
            resultLocale = System.Globalization.CultureInfo.GetCultureInfo(CStr(locale))
        ElseIf TypeOf locale Is Integer Then
            resultLocale = System.Globalization.CultureInfo.GetCultureInfo(CInt(locale))
        Else
            Throw New ArgumentException("Unknown locale specification", "locale")
        End If
        Return resultLocale
    End Function
    Public Function GetNumberFormatInfoFromLocale(locale As Object) As Globalization.NumberFormatInfo
        ' A NumberFormatInfo is used directly; anything else is resolved through
        ' GetCultureFromLocale and its NumberFormat.
        If TypeOf locale Is System.Globalization.NumberFormatInfo Then
            Return locale
        Else
            Return GetCultureFromLocale(locale).NumberFormat
        End If
    End Function
End Module
