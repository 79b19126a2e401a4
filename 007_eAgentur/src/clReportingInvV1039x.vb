' Builds an investment-fund statistics report for the Bundesbank: it generates the report's file
' name, its XML fragments and its schema validation. The constructor wraps the raw rows for the
' group, the reporting company, an optional submitter, the header and the report parts. It then
' derives the distinct fund list from the parts, fills each part and only then sets the header
' defaults. The bNew2026Scheme flag, fixed in the constructor, decides which schema CheckContent
' validates against. Limit is a shared helper that trims and sanitises text for the submitter
' fragment.
Imports System.IO
Imports System.Reflection


Partial Public Class clReportingInvV1039x

	Public Gesellschaft	As clCorporation
	Public Einreicher As clCorporation
	Public Konzern As clCorporation

	Public MeldungsTeile() As clInvV_1039x
	Public Fonds() As String

	Public MeldungsKopf As clInvV_10389

	Public DataBlock As clDataBlock
	Public bNew2026Scheme As Boolean = False

	Public Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, oGS As clRowData, oMeldungsKopf As clRowData, arrMeldungen() As clRowData, Optional oEinreicher As clRowData = Nothing)
		DataBlock = oDataBlock
		' The flag is true when Q3800 equals the literal final month or when its first four
		' characters parse to a later year. For example, "2026M03" gives 2026 > 2025, so true, and
		' "2025M06" gives false. The value must have at least four characters or Substring throws.
		Me.bNew2026Scheme = IIf((oMeldungsKopf.FieldData("Q3800").ValueString.Equals("2025M12") OrElse MakeInt(oMeldungsKopf.FieldData("Q3800").ValueString.Substring(0, 4)) > 2025), True, False)
		If oKonzern IsNot Nothing Then
			Konzern = New clCorporation(oDataBlock, oKonzern)
		End If
		If oEinreicher IsNot Nothing Then
			Einreicher = New clCorporation(oDataBlock, oEinreicher)
		Else
			' Without a separate submitter row, the reporting company's own row is used, built as
			' a separate clCorporation instance.
			Einreicher = New clCorporation(oDataBlock, oGS)
		End If
		Gesellschaft = New clCorporation(oDataBlock, oGS)
		MeldungsKopf = New clInvV_10389(oDataBlock, oMeldungsKopf)
		MeldungsTeile = (From a In arrMeldungen Select New clInvV_1039x(oDataBlock, a)).ToArray()
		' Produkt is read before Fill runs on any part, so the fund list depends only on what the
		' clInvV_1039x constructor sets.
		Fonds = (From m In MeldungsTeile Select m.Produkt).Distinct().ToArray
		Array.ForEach(MeldungsTeile, Sub(m)
										   m.Fill()
									   End Sub)

		' Called after every part is filled, so the header defaults are applied last.
		MeldungsKopf.SetDefaults()
	End Sub
	Public Function GetFilename() As String
		' The name is built from a T or P test flag, the company's Bundesbank ID, the period's
		' last date as yyyyMMdd, an optional "korrektur_" prefix and the file number padded to
		' three digits. For example, file number 7 becomes "007".
		Return "IFS." + If(MeldungsKopf.LieferungTestMeldung, "T", "P") + ".M." + Gesellschaft.BundesbankID + "." + New clCalcTerms(MeldungsKopf.LieferungPeriode).LastDate.ToString("yyyyMMdd") + "." + If(MeldungsKopf.LieferungKorrekturMeldung, "korrektur_", "") + MeldungsKopf.LieferungDateiNummer.ToString("000") + ".xml"
	End Function

	''' <summary>
	''' Offical schema as embedded resource
	''' </summary>   
	''' <returns></returns>
	Public Function GetReader(strFilename As String) As StreamReader
		' Source: https://www.bundesbank.de/resource/blob/639816/1d1997b8dd344ded12fd3a6369d457d8/mL/merkblatt-bbk-xml-schnittstelle-data.pdf
		' In der Anlage erhalten Sie ein Validierungsschema zur Überprüfung des Inhalts der Bestandsmeldungen von „Beteiligungs- bzw. Spezial-Investmentvermögen“. Dieses können Sie gegebenenfalls für Prüfungen vor einem Upload nutzen	
		For Each oAssembly In {[Assembly].GetExecutingAssembly(), GetType(clReportingInvV1039x).Assembly}
			' The executing assembly is searched first, then this class's assembly. The first
			' resource whose name ends with "." plus the lowercased file name is returned, and
			' only the requested name is lowercased.
			For Each strName In oAssembly.GetManifestResourceNames
				If strName.EndsWith("." + strFilename.ToLower) Then
					Return New StreamReader(oAssembly.GetManifestResourceStream(strName))
				End If
			Next strName
		Next oAssembly
		' When no resource matches, the caller gets Nothing, and that is passed straight into
		' AddSchema.
		Return Nothing
	End Function
	''' <summary>
	''' Check if the given string is a valid XML according to the official BBK schema
	''' </summary>   
	''' <param name="strContent"></param>
	''' <returns></returns>
	Public Function CheckContent(strContent As String) As clXMLValidator
		Dim oResult As New clXMLValidator
		Try
			' The base schema is always added first, followed by exactly one variant schema chosen
			' by the constructor's flag.
			oResult.AddSchema("http://www.bundesbank.de/xmw/2003-01-01", GetReader("bbk_xmw_basis.xsd"))
			If bNew2026Scheme Then
				oResult.AddSchema("http://www.bundesbank.de/statistik/invv/v2", GetReader("bbk_xml_spezielles_schema_xsd_2026.xsd"))
			Else
				oResult.AddSchema("http://www.bundesbank.de/statistik/invv/v1", GetReader("bbk_xml_spezielles_schema_xsd.xsd"))
			End If
			oResult.Validate(strContent)

		Catch ex As Exception
			' Any failure is shown to the user, and the validator is still returned in whatever
			' state it reached.
			ShowError(_TF("Programmfehler beim Validieren eines XML-Dokuments!" + vbNewLine + "Exception: {0}", ex.ToString))
		End Try

		Return oResult
	End Function

	Private Function GetAbsenderKontakt() As XElement
		' Optional fields go through ElementOrNothing, while ZUNAME and TELEFON are always
		' emitted. Spaces are stripped from the phone and fax numbers, and an empty number becomes
		' an empty string.
		Dim xAbsender As XElement = <bbk:KONTAKT xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01">
			<%= New XComment("Kontaktdaten mimevel://" + MeldungsKopf.Row.Identifier.ToString) %>
			<%= clInvV_1039x.ElementOrNothing("bbk:ANREDE", clReporting.FixString(MeldungsKopf.InstKontaktAnrede)) %>
			<%= clInvV_1039x.ElementOrNothing("bbk:VORNAME", clReporting.FixString(MeldungsKopf.InstKontaktVorname)) %>
			<bbk:ZUNAME><%= clReporting.FixString(MeldungsKopf.InstKontaktName) %></bbk:ZUNAME>
			<%= clInvV_1039x.ElementOrNothing("bbk:ABTEILUNG", clReporting.FixString(MeldungsKopf.InstKontaktAbteilung)) %>
			<bbk:TELEFON><%= If(IsEmpty(MeldungsKopf.InstKontaktTel), String.Empty, MeldungsKopf.InstKontaktTel.Replace(" ", "")) %></bbk:TELEFON>
			<%= clInvV_1039x.ElementOrNothing("bbk:FAX", If(IsEmpty(MeldungsKopf.InstKontaktTelefax), String.Empty, MeldungsKopf.InstKontaktTelefax.Replace(" ", ""))) %>
			<%= clInvV_1039x.ElementOrNothing("bbk:EMAIL", clReporting.FixString(MeldungsKopf.InstKontaktMail)) %>
			<%= clInvV_1039x.ElementOrNothing("bbk:EXTRANET-ID", MeldungsKopf.InstKontaktExtranetID) %>
		</bbk:KONTAKT>
		Return xAbsender
	End Function

	Private Function GetEinreicher() As XElement
		' Unlike the contact fragment, names and address lines here are capped at 150 or 80
		' characters through Limit.
		Dim xItem = <EINREICHER xmlns="http://www.bundesbank.de/statistik/invv/v1">
						<BBK_INSTITUTS_ID><%= Einreicher.BundesbankID %></BBK_INSTITUTS_ID>
						<NAME><%= Limit(clReporting.FixString(Einreicher.Address.Firma), 150) %></NAME>
						<STRASSE><%= Limit(clReporting.FixString(Einreicher.Address.Strasse), 80) %></STRASSE>
						<PLZ><%= Einreicher.Address.PLZ %></PLZ>
						<ORT><%= Limit(clReporting.FixString(Einreicher.Address.Wohnort), 80) %></ORT>
						<LAND><%= Einreicher.Address.Land %></LAND>
						<KONTAKTE xmlns="http://www.bundesbank.de/statistik/invv/v1">
							<ANREDE><%= Limit(clReporting.FixString(MeldungsKopf.InstKontaktAnrede), 80) %></ANREDE>
							<%= clInvV_1039x.ElementOrNothing("VORNAME", Limit(clReporting.FixString(MeldungsKopf.InstKontaktVorname), 80)) %>
							<NACHNAME><%= Limit(clReporting.FixString(MeldungsKopf.InstKontaktName), 80) %></NACHNAME>
							<TELEFON><%= If(IsEmpty(MeldungsKopf.InstKontaktTel), String.Empty, MeldungsKopf.InstKontaktTel.Replace(" ", "")) %></TELEFON>
							<EMAIL><%= clReporting.FixString(MeldungsKopf.InstKontaktMail) %></EMAIL>
						</KONTAKTE>

					</EINREICHER>
		Return xItem
	End Function

	''' <summary>Meldung eines Fonds im Schema bis 2026 mit seinen Meldungsteilen.</summary>
	Private Function CreateFondsElement(strFonds As String) As XElement
		' Only the parts whose Produkt equals the given fund are passed on, together with a fresh
		' clFonds for that fund.
		Return GetMeldungUntil2026(strFonds, MeldungsKopf, Konzern, New clFonds(DataBlock, strFonds), MeldungsTeile.Where(Function(m) m.Produkt = strFonds))
	End Function

	''' <summary>Allgemeine Angaben (10390) eines Meldungsteils im Schema ab 2026.</summary>
	Private Function CreateMeldungsteilElement(oTeil As clInvV_1039x) As XElement
		' Delegates entirely to the part, passing True and Nothing as its arguments.
		Return oTeil.GetInvvs_10390(True, Nothing)
	End Function

	Public Shared Function Limit(strIn As String, nMaxLength As Integer) As String
		' Null or empty input yields an empty string rather than Nothing.
		If String.IsNullOrEmpty(strIn) Then Return String.Empty
		' The characters &, ", ', <, > and the en dash are each replaced by a space before
		' truncation, so the output length never changes from this step.
		If strIn.Contains("&"c) Then strIn = strIn.Replace("&", " ")
		If strIn.Contains(""""c) Then strIn = strIn.Replace("""", " ")
		If strIn.Contains("'"c) Then strIn = strIn.Replace("'", " ")
		If strIn.Contains("<"c) Then strIn = strIn.Replace("<", " ")
		If strIn.Contains(">"c) Then strIn = strIn.Replace(">", " ")
		If strIn.Contains("–"c) Then strIn = strIn.Replace("–", " ")

		' Truncation counts characters after the replacements. For example, Limit("A&B", 2)
		' becomes "A B" and then "A ".
		If strIn.Length > nMaxLength Then
			Limit = strIn.Substring(0, nMaxLength)
		Else
			Limit = strIn
		End If

	End Function


End Class
