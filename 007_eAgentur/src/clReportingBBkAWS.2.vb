' Builds XML elements, file names and schema validation for a report in the direk namespace, and
' fills the database rows that feed it. The XML helpers take one report part (clBBkAWS_Kx) and
' return an element, or Nothing when the part's flags say the element is not needed. The value
' helpers scale amounts to millions or thousands and turn booleans into ja/nein.
' GetMeldungsDetailsKx and GetMeldungsDetailsAbgang read the detail rows of a part, split by the
' MD_IstAbgang flag. The shared routines work on the data block directly: CreateMissingReports
' adds one report row per matching plan entry under the current header, and QueryValues then runs
' each plan position's stored SQL to copy values into those report rows and rebuild their detail
' rows.
Option Strict Off
Option Explicit On

Imports System.IO
Imports eAgentur.ExtensionMethods
Imports System.Xml.Linq

Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk

    ''' <summary>
    ''' Report parts of the current delivery; GetFilename reads the plan of the first element in
    ''' debug mode, so the array needs at least one element before that call.
    ''' </summary>
    Public MeldungsTeile() As clBBkAWS_Kx


    Public Function GetVerkaufAusland(oMeldungsTeil As clBBkAWS_Kx) As XElement


        ' The element is emitted when at least one of the two flags is set; with both false the
        ' caller gets Nothing and adds no element.
        If (oMeldungsTeil.Zahlungsmeldung = True OrElse oMeldungsTeil.Unterfreigrenze = True) Then
            Dim oneVERKAUFAUSLAND = New XElement(XName.Get("VERKAUF-AUSLAND", "http://www.bundesbank.de/xmw/direk/2021-01-01"))
            oneVERKAUFAUSLAND.Add(New XAttribute("zahlungsmeldung", ConvertBool(oMeldungsTeil.Zahlungsmeldung)))
            oneVERKAUFAUSLAND.Add(New XAttribute("unterfreigrenze", ConvertBool(oMeldungsTeil.Unterfreigrenze)))
            ' The namespace is also written as a plain xmlns attribute with the same value as the
            ' element's own namespace.
            oneVERKAUFAUSLAND.Add(New XAttribute("xmlns", "http://www.bundesbank.de/xmw/direk/2021-01-01"))
            Return oneVERKAUFAUSLAND
        Else
            Return Nothing
        End If


    End Function


    ''' <summary>
    ''' Looks up the type of the plan the report part belongs to, by joining the report row to its
    ''' plan on ID and owner.
    ''' </summary>
    Public Function GetMeldungsArt(MeldungsTeil As clBBkAWS_Kx) As String

        Dim strSQL As String

        strSQL = "SELECT PL_MeldungsTyp
FROM AIFM_ML_Meldungen
INNER JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner
WHERE ML_ID = '" & Replace(MeldungsTeil.Key, "'", "''") & "'"


        ' The query result is turned into text with ToString, so a missing row has to come back
        ' from GetValueFromQuery as a non-null value for this to return.
        Return DataBlock.DataEngine.GetValueFromQuery(strSQL, False, Nothing, True).ToString

    End Function

    ''' <summary>
    ''' Returns the detail rows of the part that are not flagged as outflows (MD_IstAbgang = 0);
    ''' GetMeldungsDetailsAbgang is the same query with the flag set to 1.
    ''' </summary>
    Public Function GetMeldungsDetailsKx(MeldungsTeil As clBBkAWS_Kx) As clBBkAWS_Details()
        Dim strSQL As String

        strSQL = "SELECT AIFM_MD_MeldungsDetails.*
FROM AIFM_ML_Meldungen
INNER Join AIFM_MD_MeldungsDetails ON MD_MeldungID = ML_ID And MD_Owner = ML_Owner
WHERE ML_ID = '" & Replace(MeldungsTeil.Key, "'", "''") & "'
AND MD_IstAbgang = 0"

        Dim oTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(strSQL, True, Nothing, -1)
        Dim oList As List(Of clBBkAWS_Details) = New List(Of clBBkAWS_Details)
        For Each oRow As DataRow In oTable.Rows
            Dim oRD As clRowData = New clRowData(oRow)
            ' Each raw row is passed through QueryRow on the data block before it is wrapped, so
            ' the details object is built from the block's row data rather than only from the
            ' plain DataRow.
            DataBlock.QueryRow(oRD, False)
            oList.Add(New clBBkAWS_Details(DataBlock, oRD))
        Next

        ' With no matching rows the result is an empty array, not Nothing.
        Return oList.ToArray

    End Function


    Public Function GetMeldungsDetailsAbgang(MeldungsTeil As clBBkAWS_Kx) As clBBkAWS_Details()
        Dim strSQL As String

        strSQL = "SELECT AIFM_MD_MeldungsDetails.*
FROM AIFM_ML_Meldungen
INNER Join AIFM_MD_MeldungsDetails ON MD_MeldungID = ML_ID And MD_Owner = ML_Owner
WHERE ML_ID = '" & Replace(MeldungsTeil.Key, "'", "''") & "'
AND MD_IstAbgang = 1"

        Dim oTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(strSQL, True, Nothing, -1)
        Dim oList As List(Of clBBkAWS_Details) = New List(Of clBBkAWS_Details)
        For Each oRow As DataRow In oTable.Rows
            Dim oRD As clRowData = New clRowData(oRow)
            DataBlock.QueryRow(oRD, False)
            oList.Add(New clBBkAWS_Details(DataBlock, oRD))
        Next

        Return oList.ToArray
    End Function

    Public Function GetKonzern(MeldungsTeil As clBBkAWS_Kx) As XElement

        ' The group block is only written for parts that have a group dependency; otherwise the
        ' caller receives Nothing.
        If MeldungsTeil.GroupDependency = False Then Return Nothing

        Dim KENNGROESSEN_KONZERN = New XElement(XName.Get("KENNGROESSEN-KONZERN", "http://www.bundesbank.de/xmw/direk/2021-01-01"))

        ' Turnover and balance sheet total are written in millions via ParseMioValue, so a Nothing
        ' amount gives an empty element rather than a missing one.
        KENNGROESSEN_KONZERN.Add(New XElement(XName.Get("UMSATZ", "http://www.bundesbank.de/xmw/direk/2021-01-01"), New XAttribute("einheit", "Waehrung"), New XAttribute("dimension", "Mio"), ParseMioValue(MeldungsTeil.KonzernUmsatz)))

        KENNGROESSEN_KONZERN.Add(New XElement(XName.Get("BESCHAEFTIGTE", "http://www.bundesbank.de/xmw/direk/2021-01-01"), MeldungsTeil.KonzernBeschaeftigte))

        KENNGROESSEN_KONZERN.Add(New XElement(XName.Get("BILANZSUMME", "http://www.bundesbank.de/xmw/direk/2021-01-01"), New XAttribute("einheit", "Waehrung"), New XAttribute("dimension", "Mio"), ParseMioValue(MeldungsTeil.KonzernBilanzsumme)))


        ' The order of the Add calls is the order of the child elements in the output; the texts
        ' go through clReporting.FixString, while the headcount and the internal number are
        ' written as they are.
        KENNGROESSEN_KONZERN.Add(New XElement(XName.Get("KONZERN", "http://www.bundesbank.de/xmw/direk/2021-01-01"),
  New XElement(XName.Get("NAME", "http://www.bundesbank.de/xmw/direk/2021-01-01"), clReporting.FixString(MeldungsTeil.KonzernName)),
  New XElement(XName.Get("SITZ", "http://www.bundesbank.de/xmw/direk/2021-01-01"), clReporting.FixString(MeldungsTeil.KonzernSitz)),
  New XElement(XName.Get("WIRTSCHAFTSZWEIG", "http://www.bundesbank.de/xmw/direk/2021-01-01"), clReporting.FixString(MeldungsTeil.KonzernWirtschaftszweig)),
  New XElement(XName.Get("INTERNEFNR", "http://www.bundesbank.de/xmw/direk/2021-01-01"), MeldungsTeil.KonzernInterneFNr))
        )

        KENNGROESSEN_KONZERN.Add(New XAttribute("xmlns", "http://www.bundesbank.de/xmw/direk/2021-01-01"))

        Return KENNGROESSEN_KONZERN

    End Function


    ''' <summary>
    ''' Builds the relative output path of the XML file: a folder BBk_AWS_ plus the delivery period,
    ''' then a file name whose pattern depends on a debug flag.
    ''' </summary>
    Public Function GetFilename(oMeldung As clReportingBBk.clBBk, oProdukt As clFonds) As String

        'https://en-de.bundesbank.de/fileadmin/xmw/common/spezifikation_xmw/xmw_technische_spezifikation_2025_de.pdf

        If IsDebugFlagTrue("BBK_SUBMIT_NEXT", False) Then
            ' In debug mode the report type is read from field P06Q2 of the plan of the first
            ' report part.
            Dim oRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(MeldungsTeile.First().PlanID, xtbl.PL.Table), False)
            ' Select Case True takes the first matching case, so a type containing both DIREK and
            ' K4 goes to the DIREK branch; anything matching neither is named K3.
            Select Case True
                Case oRow.FieldData("P06Q2").ValueString.ContainsCI("DIREK")
                    Return "BBk_AWS_" & oMeldung.LieferungPeriode.ToString & Path.DirectorySeparatorChar & "AWN." & If(oMeldung.LieferungTestMeldung, "T", "P") & "." & oRow.FieldData("P06Q2").ValueString & "." & oProdukt.BBkFirmenNr & "." & New clCalcTerms(oMeldung.LieferungPeriode, 0).LastDate.ToString("yyyyMMdd") & "." & oMeldung.Dateinummer.ToString("000") & ".xml"
                Case oRow.FieldData("P06Q2").ValueString.ContainsCI("K4")
                    Return "BBk_AWS_" & oMeldung.LieferungPeriode.ToString & Path.DirectorySeparatorChar & "AWN." & If(oMeldung.LieferungTestMeldung, "T", "P") & ".K4." & oProdukt.BBkFirmenNr & "." & New clCalcTerms(oMeldung.LieferungPeriode, 0).LastDate.ToString("yyyyMMdd") & "." & oMeldung.Dateinummer.ToString("000") & ".xml"
                Case Else
                    Return "BBk_AWS_" & oMeldung.LieferungPeriode.ToString & Path.DirectorySeparatorChar & "AWN." & If(oMeldung.LieferungTestMeldung, "T", "P") & ".K3." & oProdukt.BBkFirmenNr & "." & New clCalcTerms(oMeldung.LieferungPeriode, 0).LastDate.ToString("yyyyMMdd") & "." & oMeldung.Dateinummer.ToString("000") & ".xml"
            End Select
        Else
            ' Without the debug flag each file number gets its own subfolder, test deliveries get
            ' a TEST_ prefix, and every M is removed from the period; for example period text P1M2
            ' would become P12.
            Return "BBk_AWS_" & oMeldung.LieferungPeriode.ToString & Path.DirectorySeparatorChar & If(oMeldung.LieferungTestMeldung, oMeldung.Dateinummer & Path.DirectorySeparatorChar & "TEST_", oMeldung.Dateinummer & Path.DirectorySeparatorChar) & "direk_" & oMeldung.LieferungPeriode.Replace("M", "") & "_" & oProdukt.BBkFirmenNr & ".xml"
        End If

    End Function


    ''' <summary>
    ''' Replaces characters that need escaping or are not wanted in the output with spaces, then
    ''' cuts to the maximum length; for example "A&amp;B &lt;C&gt;" with length 5 becomes "A B  C "
    ''' and then "A B  ".
    ''' </summary>
    Public Overrides Function Limit(strIn As String, nMaxLength As Integer) As String

        ' A Nothing input comes back as an empty string, never as Nothing.
        If String.IsNullOrEmpty(strIn) Then
            Return String.Empty
        End If

        If strIn.Contains("&"c) Then strIn = strIn.Replace("&", " ")

        If strIn.Contains(""""c) Then strIn = strIn.Replace(Chr(34), " ")

        If strIn.Contains("'"c) Then strIn = strIn.Replace(Chr(39), " ")
        If strIn.Contains("<"c) Then strIn = strIn.Replace("<", " ")
        If strIn.Contains(">"c) Then strIn = strIn.Replace(">", " ")
        If strIn.Contains("–"c) Then strIn = strIn.Replace("–", " ")

        ' The cut happens after the replacements, which keep the length unchanged, so the limit
        ' counts the cleaned text.
        If strIn.Length > nMaxLength Then
            Return strIn.Substring(0, nMaxLength)
        Else
            Return strIn
        End If

    End Function


    ''' <summary>
    ''' Registers the base schema and the direk schema under their namespaces and validates the XML
    ''' text against them.
    ''' </summary>
    Public Function CheckContent(strContent As String) As clXMLValidator

        Dim X As New clXMLValidator
        Try
            X.AddSchema("http://www.bundesbank.de/xmw/2003-01-01", GetReader("bbk_xmw_basis.xsd"))
            X.AddSchema("http://www.bundesbank.de/xmw/direk/2021-01-01", GetReader("BbkXmwDirek_2021.xsd"))
            X.Validate(strContent)
        Catch ex As System.Exception
            Call ShowError(_TF("Programmfehler beim Validieren eines XML-Dokuments!" & vbNewLine & "Exception: {0}", ex.ToString))
        End Try

        Return X

    End Function


    ''' <summary>
    ''' Converts an amount to whole millions as text; for example 12,345,678 becomes 12.345678
    ''' before RoundKfmDec rounds it to zero decimals, and a missing value gives an empty string.
    ''' </summary>
    Friend Shared Function ParseMioValue(nValue As Decimal?) As String

        If nValue.HasValue = False Then Return String.Empty

        nValue = RoundKfmDec((MakeDecimal(nValue, Nothing) / 1000000), 0)

        Return MakeText(nValue)

    End Function

    ''' <summary>
    ''' Same as ParseMioValue but in thousands; for example 2,500 is 2.5 before rounding to zero
    ''' decimals.
    ''' </summary>
    Friend Shared Function ParseThousandValue(nValue As Decimal?) As String

        If nValue.HasValue = False Then Return String.Empty

        nValue = RoundKfmDec((MakeDecimal(nValue, Nothing) / 1000), 0)

        Return MakeText(nValue)

    End Function


    ''' <summary>
    ''' Replaces the line-break sequence with a single space so the text stays on one line; Nothing
    ''' is passed through unchanged.
    ''' </summary>
    Public Shared Function RemoveVbCrLf(oText As String) As String

        If oText Is Nothing Then Return Nothing
        Return oText.Replace(vbNewLine, " ")

    End Function

    ''' <summary>
    ''' Boolean attribute values are written as the words ja and nein.
    ''' </summary>
    Public Shared Function ConvertBool(bValue As Boolean) As String
        If bValue = False Then
            Return "nein"
        Else
            Return "ja"
        End If
    End Function


    ''' <summary>
    ''' True only for a group dependency with country DE, compared case-insensitively.
    ''' </summary>
    Public Shared Function DomesticallyDependant(bGroupDependency As Boolean, strCountry As String) As Boolean
        If bGroupDependency = False Then Return False
        Return strCountry.EqualsCI("DE")
    End Function

    ''' <summary>
    ''' True only for a group dependency with a country other than DE; with a group dependency
    ''' exactly one of the two functions returns true, without one both return false.
    ''' </summary>
    Public Shared Function InternationallyDependant(bGroupDependency As Boolean, strCountry As String) As Boolean
        If bGroupDependency = False Then Return False
        Return strCountry.EqualsCI("DE") = False
    End Function



    ''' <summary>
    ''' Fills report rows and their detail rows from the SQL stored on plan positions; report rows
    ''' without a plan (Q06P0 empty) are only counted in the progress.
    ''' </summary>
    Public Shared Sub QueryValues(oDataBlock As clDataBlock, oProgress As clProgressCallback, oBulk As clRowObjectsBulk,
                                                               oMKRow As clRowData, colMeldungen As List(Of clRowData))

        ' Each report row stops early when the user cancels; rows already written to the bulk stay
        ' there.
        For Each oMeldungRow As clRowData In colMeldungen
            If oProgress.UserTerminated Then
                Exit Sub
            End If
            If oMeldungRow.FieldData("Q06P0").Empty = False Then
                Dim oSQL As New clSQLQueryNew(xtbl.PP.Table, enSqlFlags.None)
                oSQL.From.AddTable(xtbl.PN.Table, JOIN_TYPE.INNER_JOIN)
                oSQL.From.AddTable(xtbl.PL.Table, JOIN_TYPE.INNER_JOIN)
                ' Selects the positions of the plan referenced by the report row, joined with the
                ' PN and PL tables.
                oSQL.Where.AddSimplePart("P0000", oMeldungRow.FieldData("Q06P0").ValueString)
                For Each oPlanPosRow In oSQL.GetRows(oDataBlock)
                    If oProgress.UserTerminated Then
                        Exit For
                    End If
                    oProgress.Increment(1,
                                        oPlanPosRow.Owner & " | " & oPlanPosRow.FieldData("P1800").ValueString)
                    ' Only positions with an XML property bag in P1803 take part; its ML and MD
                    ' entries hold comma-separated column names to copy into the report row and
                    ' the detail rows.
                    If oPlanPosRow.FieldData("P1803").ValueString.StartsWith("<XML") Then
                        Dim oXML As New clXMLPropBag(oPlanPosRow.FieldData("P1803").ValueString)
                        Dim arrMapIDsML As New List(Of String)(MakeText(oXML.GetXMLValue("ML", "FIELDS", Nothing)).Split(","c, StringSplitOptions.RemoveEmptyEntries))
                        Dim arrMapIDsMD As New List(Of String)(MakeText(oXML.GetXMLValue("MD", "FIELDS", Nothing)).Split(","c, StringSplitOptions.RemoveEmptyEntries))

                        Dim strSQL As String = oPlanPosRow.FieldData("P1820").ValueString
                        ' A position without SQL text is skipped before any query runs.
                        If mdTools.IsEmpty(strSQL) Then Continue For

                        ' The stored text is executed only when P1819 marks it as SQL; it gets
                        ' @Produkt from the product field and @Bis from the reporting date, or
                        ' Date.MaxValue when that date is empty, so the bound is then open.
                        If oPlanPosRow.FieldData("P1819").ValueString = "SQL" Then
                            Dim parList As New List(Of System.Data.Common.DbParameter)
                            Dim oCalcTerms As New clCalcTerms(oMKRow.FieldData("Q3800").ValueString, 0)
                            parList.Add(DBLayer.NewParameter("@Produkt", oMeldungRow.FieldData("Q0500").ValueString))
                            Dim nBis As Date? = oMeldungRow.FieldData("Q0003").ValueDateNullable
                            parList.Add(DBLayer.NewParameter("@Bis", If(nBis.HasValue, nBis.Value, Date.MaxValue)))
                            Dim oDT As DataTable = oDataBlock.ExecLayer.ExecuteDataTable(strSQL, parList.ToArray,
                            Nothing, True, -1)
                            ' Position of the column that holds the reference used to group detail
                            ' rows; IndexOf gives -1 when the column is missing.
                            Dim ID As Integer = oDT.Columns.IndexOf(oDT.Columns("MD_FirmaInterneFNr"))
                            ' The missing column is reported, and the whole run stops, when there
                            ' are only detail mappings and no report-row mappings.
                            If ID < 0 And arrMapIDsML.Count = 0 And arrMapIDsMD.Count <> 0 Then
                                Call mdTools.ShowError(Nothing, _T("Fehler in der Abfrage", Nothing), _T("In der Abfrage ist die Spalte MD_FirmaInterneFNr nicht vorhanden.", Nothing), Nothing, Nothing)
                                Exit Sub
                            End If

                            ' Holds the references already cleared per report key; it is created
                            ' per position, so clearing repeats for each position of the plan.
                            Dim dictMelderef As New Dictionary(Of String, List(Of String))
                            Try
                                For Each oRow As DataRow In oDT.Rows
                                    If oProgress.UserTerminated Then
                                        Exit For
                                    End If
                                    ' Each mapped column name is turned into a field ID through
                                    ' FieldMap and its value is copied onto the report row; the
                                    ' last result row wins for each field.
                                    For Each strJob As String In arrMapIDsML
                                        strJob = strJob.Trim()
                                        Dim oFM As mdFieldmap.FieldMap.Entry = FieldMap.Item(FieldMap.FieldIDbyRealName(strJob))
                                        Dim oValue As Object = oRow.Item(strJob)
                                        If oValue IsNot Nothing Then
                                            oMeldungRow.SetFieldData(oFM.FieldID, oValue, False)
                                        End If
                                    Next
                                    If arrMapIDsMD.Count > 0 Then
                                        Dim strMelderef As String = MakeText(oRow.Item(ID))
                                        Dim oZielZeile As clRowData
                                        ' The first result row for a reference deletes that
                                        ' report's existing detail rows with the same reference;
                                        ' later rows with the same reference only add, so rows
                                        ' written earlier in this loop are not removed.
                                        If Not dictMelderef.ContainsKey(oMeldungRow.Key) OrElse Not dictMelderef(oMeldungRow.Key).Contains(strMelderef) Then
                                            Dim oSQLdel As New clSQLQueryNew(xtbl.MD.Table, enSqlFlags.None)
                                            oSQLdel.Where.AddSimplePart("Q46Q0", oMeldungRow.Key)
                                            oSQLdel.Where.AddSimplePart("Q4132", strMelderef)
                                            For Each oDelRow In oSQLdel.GetRowDataList(oDataBlock)
                                                oDelRow.DeleteBulk(oBulk)
                                            Next
                                            If dictMelderef.ContainsKey(oMeldungRow.Key) Then
                                                dictMelderef(oMeldungRow.Key).Add(strMelderef)
                                            Else
                                                dictMelderef.Add(oMeldungRow.Key, New List(Of String) From {strMelderef})
                                            End If
                                        End If
                                        ' Each result row becomes a new detail row with a counter
                                        ' key, linked to the report and the reference, and filled
                                        ' from the MD column list.
                                        oZielZeile = oDataBlock.GetNewRowWithAutocounter(xtbl.MD.Table, Nothing)
                                        oZielZeile.SetFieldData("Q46Q0", oMeldungRow.Key, False)
                                        oZielZeile.SetFieldData("Q4132", strMelderef, False)
                                        For Each strJob As String In arrMapIDsMD
                                            strJob = strJob.Trim()
                                            Dim oFM As mdFieldmap.FieldMap.Entry = FieldMap.Item(FieldMap.FieldIDbyRealName(strJob))
                                            Dim oValue As Object = oRow.Item(strJob)
                                            If oValue IsNot Nothing Then
                                                oZielZeile.SetFieldData(oFM.FieldID, oValue, False)
                                            End If
                                        Next
                                        oZielZeile.SaveBulk(oBulk)

                                    End If
                                Next

                                ' The report row is saved only when the copying changed it; all
                                ' saves and deletes go into the shared bulk object.
                                If oMeldungRow.Changed = True Then
                                    oMeldungRow.SaveBulk(oBulk)
                                End If

                            Catch ex As System.Exception
                                ' Any error shows a message and ends the whole routine, including
                                ' the remaining report rows.
                                mdTools.ShowError(ex, Nothing, True)
                                Exit Sub
                            End Try
                        End If
                    End If
                Next
                ' One extra progress step per report row with a plan, on top of one step per
                ' position and one per report row.
                oProgress.Increment(1, Nothing)
            End If
            oProgress.Increment(1, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Adds a report row for each K3 and then each K4 plan that has none under the current header
    ''' (Q3000); a Nothing list means all plans, an empty list means none.
    ''' </summary>
    Public Shared Sub CreateMissingReports(oDataBlock As clDataBlock, lstPossibleProducts As List(Of clRowIdentifier), oProgress As clProgressCallback)

        Dim SQL As New clSQLQueryNew(enSqlFlags.None)
        SQL.Fields.AddRange(xtbl.PL.Table.Fields)
        SQL.Where.AddSimplePart("P06Q2", "AWS_K3")
        ' The empty-list check returns before any query runs or the progress dialog opens.
        If lstPossibleProducts IsNot Nothing AndAlso lstPossibleProducts.Count = 0 Then
            Return
        End If
        Dim oRows As List(Of clRowData) = SQL.GetRowDataList(oDataBlock)
        oProgress.ShowDialog(GetRunningMainForm())
        oProgress.ProgressMax = oRows.Count
        For Each oPlanPos In oRows
            oProgress.Increment(1, _T("Meldungen K3 werden angelegt", Nothing) & " | " & oPlanPos.FieldData("P0621").ValueString)
            ' A plan takes part when the list holds an identifier with the PL table ID and the
            ' plan's key.
            If lstPossibleProducts Is Nothing OrElse lstPossibleProducts.Exists(
                    Function(oRid As clRowIdentifier) oRid.TableID = xtbl.PL.Table.TableID AndAlso oRid.Key = oPlanPos.Key) Then
                ' Counts the report rows already linked to this header and plan; the tab between
                ' the clauses is only whitespace inside the SQL text, and quotes in both keys are
                ' doubled.
                Dim nAnzahl As Integer = MakeInt(oDataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(oDataBlock("Q3000").ValueString, "'", "''") & "'" & vbTab & "AND ML_PlanID = '" & Replace(oPlanPos.FieldData("P0000").ValueString, "'", "''") & "'", False, Nothing, True))
                If nAnzahl = 0 Then
                    ' The new row gets its key from the table's counter and the table's default
                    ' owner, is linked to the header (Q06Q3) and the plan (Q06P0), and is saved at
                    ' once instead of through a bulk.
                    Dim oNew As New clRowData(New clRowIdentifier(oDataBlock.DataEngine.CounterValue(oDataBlock, xtbl.ML.Table.TableID), xtbl.ML.Table.DefaultOwner(), xtbl.ML.Table.TableID))
                    oNew.SetFieldData("Q06Q3", oDataBlock("Q3000"), False)
                    oNew.SetFieldData("Q06P0", oPlanPos.FieldData("P0000"), False)
                    oNew.Status = clRowData.enRowStatus.enPreparedForAdding
                    oNew.Save(oDataBlock, Nothing, Nothing)
                End If
            End If

        Next

        ' Second pass for K4 plans with the same checks; the progress bar is reset and sized to
        ' the K4 plans.
        SQL = New clSQLQueryNew(enSqlFlags.None)
        SQL.Fields.AddRange(xtbl.PL.Table.Fields)
        SQL.Where.AddSimplePart("P06Q2", "AWS_K4")
        oRows = SQL.GetRowDataList(oDataBlock)
        oProgress.SetProgress(0, "")
        oProgress.ProgressMax = oRows.Count
        For Each oPlanPos In oRows
            oProgress.Increment(1, _T("Meldungen K4 werden angelegt", Nothing) & " | " & oPlanPos.FieldData("P0621").ValueString)
            If lstPossibleProducts Is Nothing OrElse lstPossibleProducts.Exists(
               Function(oRid As clRowIdentifier) oRid.TableID = xtbl.PL.Table.TableID AndAlso oRid.Key = oPlanPos.Key) Then
                Dim nAnzahl As Integer = MakeInt(oDataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(oDataBlock("Q3000").ValueString, "'", "''") & "'" & vbTab & "AND ML_PlanID = '" & Replace(oPlanPos.FieldData("P0000").ValueString, "'", "''") & "'", False, Nothing, True))
                If nAnzahl = 0 Then
                    Dim oNew As New clRowData(New clRowIdentifier(oDataBlock.DataEngine.CounterValue(oDataBlock, xtbl.ML.Table.TableID), xtbl.ML.Table.DefaultOwner(), xtbl.ML.Table.TableID))
                    oNew.SetFieldData("Q06Q3", oDataBlock("Q3000"), False)
                    oNew.SetFieldData("Q06P0", oPlanPos.FieldData("P0000"), False)
                    oNew.Status = clRowData.enRowStatus.enPreparedForAdding
                    oNew.Save(oDataBlock, Nothing, Nothing)
                End If
            End If
        Next

    End Sub

End Class
