' Downloads the published euro reference rates as XML and stores them in a dictionary keyed by
' date, whose values map currency to rate. The constructor fills the instance at once. GetRates
' keeps one cached instance across calls and reloads it when the day changes or a longer history
' is needed. For a date with no entry, it looks back up to five days.
Imports System.Net
Imports System.Xml

''' <summary>
''' Exchange rates for different days
''' </summary>
Public Class clExchangeRatesList
	Inherits Dictionary(Of Date, Dictionary(Of String, Decimal))

	Public Sub New(bBigList As Boolean)
		QueryList(bBigList)
	End Sub

	''' <summary>
	''' Chooses the full history or the 90-day file, then walks the nested Cube elements. The outer
	''' Cube holds one Cube per day with a time attribute, and each of those holds one Cube per
	''' currency with its rate, parsed with the invariant culture.
	''' </summary>
	Private Sub QueryList(bBigList As Boolean)
		Dim wr As WebRequest
		Dim xdoc As XmlDocument
		Dim eCubes As XmlNodeList
		Dim bDay As XmlNode
		Dim bChildBDay As XmlNodeList
		Dim dTimeExchangeRate As Dictionary(Of String, Decimal)
		Dim strHTTPRequest As String

		If bBigList Then
			strHTTPRequest = "https://www.ecb.europa.eu/stats/eurofxref/eurofxref-hist.xml"
		Else
			strHTTPRequest = "https://www.ecb.europa.eu/stats/eurofxref/eurofxref-hist-90d.xml"
		End If

		wr = mdEService.CreateWebRequest(strHTTPRequest)
		xdoc = New XmlDocument()

		xdoc.Load(wr.GetResponse().GetResponseStream())

		Me.Clear()
		eCubes = xdoc.DocumentElement.ChildNodes()

		For Each bCubeObj As XmlNode In eCubes
			If bCubeObj.Name.Equals("Cube") Then

				bChildBDay = bCubeObj.ChildNodes()
				For Each bDay In bChildBDay
					If bDay.Name.Equals("Cube") Then
						Dim dDate = Date.Parse(bDay.Attributes.GetNamedItem("time").Value)
						dTimeExchangeRate = New Dictionary(Of String, Decimal)

						For Each bCurr As XmlNode In bDay.ChildNodes()
							Dim dValue As Decimal = Decimal.Parse(bCurr.Attributes.GetNamedItem("rate").Value, System.Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
							Dim strCurr = bCurr.Attributes.GetNamedItem("currency").Value
							dTimeExchangeRate.Add(strCurr, dValue)
						Next
						Me.Add(dDate, dTimeExchangeRate)

					End If
				Next
			End If
		Next
	End Sub

	Public Shared Function GetRates(dDate As Date, strCurrency As String) As Decimal
		Static instance As Dictionary(Of Date, Dictionary(Of String, Decimal)) = Nothing
		Static dTimeRatesRetrieved As Date = Date.Today ' zum Update bei einem Tagewechsel
		Dim bShortList As Boolean

		' EUR is the base currency, so its rate is 1 and no download is needed.
		If strCurrency = "EUR" Then Return 1

		' Dates more than 80 days back need the full history, so a cached 90-day list, which has
		' fewer than 100 days, is discarded.
		bShortList = (Date.Today - dDate).Days > 80
		If Not instance Is Nothing Then
			If bShortList AndAlso instance.Count < 100 Then
				instance = Nothing
			End If
		End If
		If (Date.Today - dTimeRatesRetrieved).Days > 0 Then
			instance = Nothing
			dTimeRatesRetrieved = Date.Today
		End If

		If instance Is Nothing Then
			instance = New clExchangeRatesList(bShortList)
		End If

		Try
			Return instance(dDate)(strCurrency)
		Catch ex As Exception
			' A missing date or currency throws here, and the nearest earlier day within five days
			' is used instead; e.g. a date without an entry, whose previous day also lacks one,
			' falls back two days.
			For i As Integer = -1 To -5 Step -1
				Dim tmpDay = dDate.AddDays(i)
				If instance.ContainsKey(tmpDay) Then
					If Not instance(tmpDay).ContainsKey(strCurrency) Then
						Throw New ExchangeRateArgumentException(_TF("Währung {0} für Datum {1} nicht gefunden.", strCurrency, tmpDay))
					Else
						Return instance(tmpDay)(strCurrency)
					End If
				End If
			Next
			Throw New ExchangeRateArgumentException(_TF("Datum {0} nicht gefunden (Datum der Erstellung {1})", dDate, dTimeRatesRetrieved))
		End Try
	End Function


End Class
