Option Compare Text

Imports System.ComponentModel
Imports eAgentur.Net.Tools
Imports eAgentur.Meldewesen
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text.RegularExpressions
Imports mimevel.common.csharp

Public Module mdReport

#Region "Konstanten"
    Public Const c_strNoDocumentNumber = "( keine Nummer vergeben )"

    Private Const c_strPostgresCustomFieldRegex As String = "t..(text|int|bool|int|date|float|text|text|bytea|timestamp)\d\d"

    Public cstrConst_ReportStationaryID As String = "Const_ReportStationaryID"
    Public cstrUseStandardReport As String = "Standard"

    Private gmoDictObsoleteFieldmapEntries As Dictionary(Of String, String) = Nothing
#End Region
#Region "Ereignisse und Delegates"

    Public Delegate Function GetFieldValueHandler(fieldName As String, <Runtime.InteropServices.Out> ByRef outFieldValue As Object) As Boolean

#End Region

#Region "Vorratsberichte auswerten"

    Friend Const DEBUG_FLAG_MIX_OLD_AND_NEW_REPORT_FAVOURITES As String = "FEATURE_#86509_MIX_OLD_AND_NEW_REPORT_FAVOURITES"

    ''' <summary>
    '''   Datenblock mit Berichtskategorien bestücken.
    '''   Es werden nur die Vorrat-Berichte ausgewertet,
    '''   weil der Sql-Where-Teil der Spezialberichte
    '''   von einer Zielspalte abhängig ist, welche nicht
    '''   identifiziert werden kann.
    ''' </summary>
    ''' <param name="oKind">
    '''   Berichts-Art
    ''' </param>
    ''' <param name="oType">
    '''   Berichtstyp
    ''' </param>
    ''' <returns>
    '''   Kategorisierter Datenblock
    ''' </returns>
    ''' <remarks>
    '''   <para>05.05.2010</para>
    ''' </remarks>
    Public Function GetReportCategoriesByKind(oKind As enReportKind, oType As enReportType) As Generic.List(Of enReportCategory)

        ' Receipts and any kind not listed below get an empty list.
        Dim CategoriesCollection As New Generic.List(Of enReportCategory)

        'Kategorisierten Datenblock mit Werten auffüllen
        Select Case oKind

            Case enReportKind.enRK_GenerallyReport
                'Berichtstyp (Vorratsbericht)
                'Standardwert der Kategorie-Kb-Optione

                CategoriesCollection.Add(enReportCategory.enRC_None)

            Case enReportKind.enRK_SubReport
                'Berichtstyp (Unterbericht)
                'Standardwerte der Kategorie-Optionen

                CategoriesCollection.Add(enReportCategory.enRC_Header)
                CategoriesCollection.Add(enReportCategory.enRC_Footer)
                CategoriesCollection.Add(enReportCategory.enRC_Stationary)

            Case enReportKind.enRK_SpecialReport

                CategoriesCollection.Add(enReportCategory.enRC_Provision)
                CategoriesCollection.Add(enReportCategory.enRC_ProvisionList)
                CategoriesCollection.Add(enReportCategory.enRC_PaymentFile)
                CategoriesCollection.Add(enReportCategory.enRC_DistributionList)
                CategoriesCollection.Add(enReportCategory.enRC_Charge)
                CategoriesCollection.Add(enReportCategory.enRC_ChargeList)
                CategoriesCollection.Add(enReportCategory.enRC_TransactionsExport)
                CategoriesCollection.Add(enReportCategory.enRC_ConsistencyCheck)
                CategoriesCollection.Add(enReportCategory.enRC_MarketingCoupon)
                CategoriesCollection.Add(enReportCategory.enRC_DebitList)
                CategoriesCollection.Add(enReportCategory.enRC_ConventionReturn)
                CategoriesCollection.Add(enReportCategory.enRC_AccountBalance)
                CategoriesCollection.Add(enReportCategory.enRC_CaseProcessing)
                CategoriesCollection.Add(enReportCategory.enRC_ReportingMainReport)
                ' The OutputPro category is offered only for OutputPro templates, and only while
                ' MimevelLiveClient is set.
                If oType = enReportType.enRT_OutputProTemplate AndAlso MimevelLiveClient IsNot Nothing Then
                    CategoriesCollection.Add(enReportCategory.enRC_OutputProReport)
                End If

        End Select

        Return CategoriesCollection

    End Function
#End Region

#Region "Simple SQL Functions"

    ''' <summary>
    '''   Gibt die übergebene Sql-Anweisung frei von PostgreSql-Bestandteilen zurück
    ''' </summary>
    ''' <param name="strSQL">
    '''     Die Sql-Anweisung, die überprüft und bereinigt werden soll
    ''' </param>
    ''' <returns>
    '''     Sql-Anweisung ohne PSQL-Statements
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   16-11-18    /*PSQL*/ Marker eingebaut
    ''' </history>
    Public Function RemovePSQLStatements(strSQL As String) As String
        If IsEmpty(strSQL) Then Return strSQL

        'Get index of PSQL marker
        Dim nIdxPostgreStart As Integer = strSQL.IndexOf(cstrPSQLMarker, StringComparison.InvariantCultureIgnoreCase)
        ' Without a PSQL marker the statement is taken as plain T-SQL and returned unchanged.
        If (nIdxPostgreStart = -1) Then Return strSQL 'No marker, nothing to clean up

        'Get index of TSQL marker
        Dim nIdxTSql As Integer = strSQL.IndexOf(cstrTSQLMarker, StringComparison.InvariantCultureIgnoreCase)
        ' Only the first occurrence of each marker is looked at. With a PSQL marker but no T-SQL
        ' marker, the whole statement counts as PSQL and nothing remains.
        If (nIdxTSql = -1) Then
            'No TSQL markers, remove all PSQL statements and return
            Return String.Empty
        Else
            If (nIdxTSql < nIdxPostgreStart) Then Return strSQL.Substring(nIdxTSql, nIdxPostgreStart - nIdxTSql) 'TSQL-Query vor PSQL-Query
            'PSQL-Query after TSQL-Query
            Return strSQL.Substring(nIdxTSql)
        End If
    End Function

    ''' <summary>
    '''   Gibt den Anteil der übergebene Sql-Anweisung als PostgreSql-statments zurück
    ''' </summary>
    ''' <param name="strSQL">
    '''     Die Sql-Anweisung, die überprüft und bereinigt werden soll
    ''' </param>
    ''' <returns>
    '''     PSQL-Statements der Sql-Anweisung
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetPSQLStatements(strSQL As String) As String
        If IsEmpty(strSQL) Then Return strSQL

        'Index von /*PSQL*/-Markierungen ermitteln
        Dim nIdxPostgreStart = strSQL.IndexOf(cstrPSQLMarker, StringComparison.InvariantCultureIgnoreCase)
        If (nIdxPostgreStart = -1) Then Return String.Empty 'Keine Markierung, keine PSql-Statements

        'Index von /*T-SQL*/-Markierungen einer Neuen Abfrage ermitteln
        Dim nIdxTSql = strSQL.IndexOf(cstrTSQLMarker, StringComparison.InvariantCultureIgnoreCase)

        'Befinden sich PSQL-Statements vor der neuen Abfrage
        If (nIdxPostgreStart < nIdxTSql) Then Return strSQL.Substring(nIdxPostgreStart, nIdxTSql - nIdxPostgreStart)

        'Befinden sich PSQL Statements nach der Abfrage
        Return strSQL.Substring(nIdxPostgreStart)
    End Function

    ''' <summary>
    ''' Both markers are SQL block comments and are searched case-insensitively. A statement still
    ''' runs with a marker left in it.
    ''' </summary>
    Public Const cstrPSQLMarker As String = "/*PSQL*/"
    Public Const cstrTSQLMarker As String = "/*T-SQL*/"

#End Region

#Region "Berichts-Sql-Statement aufbauen"

    ''' <summary>
    '''   Liefert das Sql-Statement, um einen Bericht auszuführen
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="strSQL">
    '''   Auszuführende Sql-Anfrage
    ''' </param>
    ''' <param name="strWhere">
    '''   Notwendige Filtereigenschaften in der Sql-Abfrage
    ''' </param>
    ''' <param name="strDocumentNumber">
    '''   Verwendete Übergabeparameter
    ''' </param>
    ''' <param name="bNonInteractive">
    '''   Berichtsausführung ohne Benutzereingriff, wenn nicht bekannt,
    '''   ob SQL-Anfrage-Parameter benötigt werden.
    ''' </param>
    ''' <param name="nLimit">
    '''   Anzahl der zu übergebenden Datensätze
    ''' </param>
    ''' <param name="bAddDocumentNumber">
    '''   Wert ermitteln, ob die DocumentNumber und weitere Const-Werte 
    '''   mitübergeben werden sollen
    ''' </param>
    ''' <param name="arrObjects">
    '''   Wert ermitteln
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    '''   <para>13.04.2011</para>
    ''' </remarks>
    Public Function BuildReportQuery(DataBlock As clDataBlock, strSQL As String, strWhere As String, oParameterCache As ReportParameterCache, Optional strDocumentNumber As String = "", Optional nSubReportLevel As Integer = 0, Optional bNonInteractive As Boolean = False, Optional nLimit As Integer = -1, Optional ByRef arrObjects As List(Of clRowData.clFieldData) = Nothing, Optional bAddDocumentNumber As Boolean = True, Optional nAdressVerwendung As Integer? = Nothing) As String
        ' Regular run: placeholders are resolved through the parameter dialog and an unparsable
        ' filter is logged.
        Return BuildReportQuery_Int(DataBlock, strSQL, strWhere, oParameterCache, strDocumentNumber, nSubReportLevel, bNonInteractive, nLimit, arrObjects, bAddDocumentNumber, nAdressVerwendung, False, False)
    End Function

    ''' <summary>
    '''   Zusatzmethode um eine Berichtsabfrage für einen Test aufzubauen
    '''   um Sonderzeichen nicht zu ersetzen
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="strSQL"></param>
    ''' <param name="strWhere"></param>
    ''' <param name="strDocumentNumber"></param>
    ''' <param name="bNonInteractive"></param>
    ''' <param name="nLimit"></param>
    ''' <param name="arrObjects"></param>
    ''' <param name="bAddDocumentNumber"></param>
    ''' <param name="nAdressVerwendung"></param>
    ''' <returns></returns>
    Public Function BuildReportQueryForSQLTest(DataBlock As clDataBlock, strSQL As String, strWhere As String, oParameterCache As ReportParameterCache, Optional strDocumentNumber As String = "", Optional nSubReportLevel As Integer = 0, Optional bNonInteractive As Boolean = False, Optional nLimit As Integer = -1, Optional ByRef arrObjects As List(Of clRowData.clFieldData) = Nothing, Optional bAddDocumentNumber As Boolean = True, Optional nAdressVerwendung As Integer? = Nothing) As String
        ' Query-test run: placeholders are evaluated without the dialog and leftovers are
        ' replaced, and exceptions are not shown to the user.
        Return BuildReportQuery_Int(DataBlock, strSQL, strWhere, oParameterCache, strDocumentNumber, nSubReportLevel, bNonInteractive, nLimit, arrObjects, bAddDocumentNumber, nAdressVerwendung, True, False)
    End Function

    Public Function BuildReportQueryForDesigner(DataBlock As clDataBlock, strSQL As String, strWhere As String, oParameterCache As ReportParameterCache, Optional strDocumentNumber As String = "", Optional nSubReportLevel As Integer = 0, Optional bNonInteractive As Boolean = False, Optional nLimit As Integer = -1, Optional ByRef arrObjects As List(Of clRowData.clFieldData) = Nothing, Optional bAddDocumentNumber As Boolean = True, Optional nAdressVerwendung As Integer? = Nothing) As String
        ' Designer run: the same as the regular run, except that an unparsable filter is shown as
        ' a hint.
        Return BuildReportQuery_Int(DataBlock, strSQL, strWhere, oParameterCache, strDocumentNumber, nSubReportLevel, bNonInteractive, nLimit, arrObjects, bAddDocumentNumber, nAdressVerwendung, False, True)
    End Function
    ''' <summary>
    '''   Liefert das Sql-Statement, um einen Bericht auszuführen
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="strSQL">
    '''   Auszuführende Sql-Anfrage
    ''' </param>
    ''' <param name="strWhere">
    '''   Notwendige Filtereigenschaften in der Sql-Abfrage
    ''' </param>
    ''' <param name="strDocumentNumber">
    '''   Verwendete Übergabeparameter
    ''' </param>
    ''' <param name="bNonInteractive">
    '''   Berichtsausführung ohne Benutzereingriff, wenn nicht bekannt,
    '''   ob SQL-Anfrage-Parameter benötigt werden.
    ''' </param>
    ''' <param name="nLimit">
    '''   Anzahl der zu übergebenden Datensätze
    ''' </param>
    ''' <param name="bAddDocumentNumber">
    '''   Wert ermitteln, ob die DocumentNumber und weitere Const-Werte
    '''   mitübergeben werden sollen
    ''' </param>
    ''' <param name="arrObjects">
    '''   Wert ermitteln
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    '''   <para>13.04.2011</para>
    ''' </remarks>
    Private Function BuildReportQuery_Int(DataBlock As clDataBlock, strSQL As String, strWhere As String, oParameterCache As ReportParameterCache, Optional strDocumentNumber As String = "", Optional nSubReportLevel As Integer = 0, Optional bNonInteractive As Boolean = False, Optional nLimit As Integer = -1, Optional ByRef arrObjects As List(Of clRowData.clFieldData) = Nothing, Optional bAddDocumentNumber As Boolean = True, Optional nAdressVerwendung As Integer? = Nothing, Optional bForQueryTest As Boolean = False, Optional bForDesignerTest As Boolean = False) As String
        Dim strSelect As String

        Try
            Dim SQLObj As New clSQLSplit

            ' PSQL parts are dropped first, so placeholders and the filter are applied to the
            ' T-SQL part only.
            strSQL = RemovePSQLStatements(strSQL)

            ' An empty document number becomes the visible placeholder text, so
            ' Const_DocumentNumber is never an empty string.
            If String.IsNullOrEmpty(strDocumentNumber) Then strDocumentNumber = c_strNoDocumentNumber


            If strSQL.Contains("@@Const_AdressVerwendung@@") Then
                ' Without a passed value, field 90827 is used, provided the block holds an RE row
                ' that contains this field.
                If Not nAdressVerwendung.HasValue Then
                    'Fallback, wenn kein Parameter übergeben wurde, dann den aus dem Vertrag ermitteln (keine Standardadresse, nur wegen der Details)
                    If DataBlock.Rows.ContainsKey(xtbl.RE.Table) AndAlso DataBlock.Rows.Item(xtbl.RE.Table).ContainsField("90827") Then
                        nAdressVerwendung = DataBlock.FieldData("90827").ValueIntegerNullable
                    End If
                End If
                ' Without any value, -1 is substituted, so the placeholder never stays in the SQL.
                If Not nAdressVerwendung.HasValue = True Then nAdressVerwendung = -1
                strSQL = strSQL.Replace("@@Const_AdressVerwendung@@", nAdressVerwendung.Value.ToString)
            End If

            ' The product value goes in as a quoted literal with single quotes doubled. It becomes
            ' NULL when field 21999 has no value.
            If strSQL.ContainsCI("@@Const_Produkt@@") Then
                Dim strProduktValue = "NULL"
                If DataBlock.FieldData("21999").ValueString IsNot Nothing Then
                    strProduktValue = "'" & DataBlock.FieldData("21999").ValueString.Replace("'", "''") & "'"
                End If
                strSQL = strSQL.Replace("@@Const_Produkt@@", strProduktValue)
            End If


            If bForQueryTest Then
                ' Test mode evaluates expressions without the dialog. Quoted leftovers become ''
                ' and unquoted ones NULL. The quoted replacement must run first, otherwise a
                ' quoted placeholder would turn into 'NULL'.
                SQLObj.SQLInputString = ExtensionMethods.RegexReplace(ExtensionMethods.RegexReplace(clExpressionHelper.ProcessSQL(New clVBA(DataBlock, "mdReportBuildReportQueryForSQLTest", New ReportParameterCache), strSQL, bNonInteractive).SQL, "'@@.*@@'", "''"), "@@.*@@", "NULL")
            Else
                SQLObj.SQLInputString = ParseUserParameters(DataBlock, Nothing, strSQL, bNonInteractive, oParameterCache)
            End If

            ' After a cancel in the parameter dialog, the filter is replaced by 1=0, so the query
            ' still runs but returns no rows.
            If IsUserCanceled(oParameterCache) Then
                'Benutzer hat Abbruch gedrückt, keine Where-Bedingung generieren
                SQLObj.AppendSQLWhere("1=0 /* User Canceled */")
            Else
                Dim strWhereSQL = clDataEngine.ParseWhereClause(DataBlock, strWhere, arrObjects:=arrObjects)
                ' A filter text that parses to an empty WHERE part is shown as a hint in the
                ' designer test and logged otherwise.
                If IsEmpty(strWhereSQL) AndAlso IsNotEmpty(strWhere) Then
                    Dim str As String = _TF("Der Filter ""{0}"" konnte nicht geparst werden. Es kam ein leerer WHERE-Teil für die Abfrage zurück.", strWhere)
                    If bForDesignerTest Then ShowHint(str) Else LogError("mdReport.BuildReportQuery", str)
                End If

                SQLObj.AppendSQLWhere(strWhereSQL)
            End If

            'add constant field for document no. (e.g. rechnungsausdruck)
            If bAddDocumentNumber Then
                ' These Const_ columns are added to every result row. Only the document number is
                ' quote-escaped.
                SQLObj.AppendSQLSelect("'" & CurrentCalcTerm.Term & "' AS Const_CalcTerm")
                SQLObj.AppendSQLSelect("'" & strDocumentNumber.Replace("'", "''") & "' AS Const_DocumentNumber")
                SQLObj.AppendSQLSelect("'" & nSubReportLevel & "' AS Const_SubReportLevel")
            End If

            ' The default -1 leaves the limit unset; 0 and above set it.
            If (nLimit >= 0) Then SQLObj.SQLLimit = nLimit

            strSelect = SQLObj.SQLOutputString
            If clDataTransformer.IsXQL(strSQL) Then
                strSelect = "/*XQL*/" & strSelect
            End If

            'extend query with fieldnames and tablenames
            Return DataBlock.GetDataEngine().ReplaceFieldAndTableIDs(strSelect)

        Catch ex As Exception
            ' On any error the function returns Nothing. The SQL test mode only logs, without an
            ' error dialog.
            If Not bForQueryTest Then ShowError(ex)
            LogException("mdReport:BuildReportQuery_Int", ex)
        End Try

    End Function

#End Region

#Region "Bericht drucken"

    ''' <summary>
    '''   Bericht drucken
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="oReportID">
    '''   Bericht
    ''' </param>
    ''' <param name="strOutput">
    '''   Zusätzlicher Übergabeparameter
    ''' </param>
    ''' <param name="strSuffix">
    '''   Dateiendung
    ''' </param>
    ''' <param name="oRecipient">
    '''   Empfänger
    ''' </param>
    ''' <param name="bArchive">
    '''   Archivierung
    ''' </param>
    ''' <param name="bWithBelegNr">
    '''   Belegnummer mitdrucken ( Hauptberichtsanwendung )
    ''' </param>
    ''' <param name="bShowfile">
    '''   Anzeige des Berichtsinhalts
    ''' </param>
    ''' <param name="strDocumentNumber">
    '''   Belegnummer Rückgabewert
    ''' </param>
    ''' <param name="lFirstPages">
    '''   Anzahl der auszugebenden Berichtsseiten
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    '''   <para>16.06.2011</para>
    ''' </remarks>
    Public Function PrintReport(DataBlock As clDataBlock, oReportID As clRowIdentifier, strOutput As String, strSuffix As String,
                        oRecipient As clRowIdentifier, Optional bArchive As Boolean = False,
                        Optional bWithBelegNr As Boolean = False, Optional bShowfile As Boolean = True,
                        Optional ByRef strDocumentNumber As String = "", Optional lFirstPages As Integer = 0) As String

        ' Only identifiers of table 90 are printed. Anything else returns Nothing without a
        ' message.
        If oReportID Is Nothing OrElse oReportID.Table.TableID <> "90" Then Return Nothing

        ' A missing recipient becomes an empty identifier, so the job always has one.
        If oRecipient Is Nothing Then oRecipient = New clRowIdentifier

        Dim oPrintJob As New clPrintJob(DataBlock, oReportID)
        oPrintJob.Output = strOutput
        oPrintJob.Suffix = strSuffix
        oPrintJob.Recipient = oRecipient
        oPrintJob.ArchiveReport = bArchive
        oPrintJob.WithBelegNo = bWithBelegNr
        oPrintJob.ShowFile = bShowfile
        oPrintJob.FirstPages = lFirstPages

        Dim strError As String = oPrintJob.LoadAndRunReport()

        ' A report without data returns Nothing before the error text is checked, so no error
        ' dialog appears for it.
        If oPrintJob.ReportData.DataEmpty Then Return Nothing

        If Not String.IsNullOrEmpty(strError) Then
            ShowError(_T("Fehler beim Drucken") & vbNewLine & strError)
            Return Nothing
        End If

        ' The document number is read after printing and before disposal. It is given back both
        ' through the ByRef parameter and as the result.
        oPrintJob.PrintReport()
        strDocumentNumber = oPrintJob.Documentnumber
        oPrintJob.DisposeReport()

        Return oPrintJob.Documentnumber

    End Function

    ''' <summary>
    '''   Suche einen Bericht nach Bezeichnung
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="strReportName">
    '''   Name des Berichts
    ''' </param>
    ''' <returns>
    '''   Rowidentifier des gefundenen Berichts. Nothing, falls der Bericht nicht existiert
    ''' </returns>
    ''' <remarks>
    '''   Der Funktionsaufruf aus mimevel.report ist laut
    '''   #14141 auf die neue Funktion umgestellt => Wenn
    '''   es bei geämdertem Vb-Code zu konflikten kommt:
    '''   Diese Funktion rausnehmen
    ''' </remarks>
    <Obsolete("#14141: Bitte GetReportIdentifierFromName() benutzen (Unterschied: Die neue Funktion liefert Nothing, wenn der Bericht nicht existiert)")>
    Public Function GetReportIDFromName(DataBlock As clDataBlock, strReportName As String) As clRowIdentifier
        ' Unlike GetReportIdentifierFromName, an unknown name still yields an identifier, with an
        ' empty key.
        Dim strID As String
        With DataBlock
            strID = MakeText(.GetDom("90000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"90001", strReportName}}), Nothing))
        End With
        Return New clRowIdentifier(strID, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table)
    End Function

    Public Function GetReportIdentifierFromName(oDataBlock As clDataBlock, strReportName As String) As clRowIdentifier
        Dim strID = MakeText(oDataBlock.GetDom("90000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"90001", strReportName}}), Nothing))
        If IsNotEmpty(strID) Then
            Return New clRowIdentifier(strID, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetReportIdentifierFromNameOrID(oDataBlock As clDataBlock, strReportName As String) As clRowIdentifier
        ' A row matches when either its name or its key equals the text; the first hit is taken.
        Dim strID = MakeText(oDataBlock.GetDom("90000", enDOMFunction.DOMFirst, clDataEngine.WhereAnyCollectionFactory(New String()() {New String() {"90001", strReportName}, New String() {"90000", strReportName}}), Nothing))
        If IsNotEmpty(strID) Then
            Return New clRowIdentifier(strID, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetReportNameFromID(DataBlock As clDataBlock, strID As String) As String

        Dim RE As mdFieldmap.TableMap.Entry = xtbl.RE.Table

        Return MakeText(DataBlock.GetDom("90001", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"90000", strID}}), Nothing))

    End Function

    ''' <summary>
    '''   Liefert eine Collection von Berichtsdatenzeilen anhand einer angegebenen Kategorie
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="nCategory">
    '''   Kategorie
    ''' </param>
    ''' <returns>
    '''   Rowcollection alle gefundenen Berichte
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetReportsFromCategory(DataBlock As clDataBlock, nCategory As enReportCategory) As Generic.List(Of clRowData)

        Dim sqlQuery As New clSQLQueryNew(enSqlFlags.None)
        sqlQuery.From.Table = xtbl.RE.Table
        With sqlQuery.Fields
            .Add("90000")
            .Add("90999")
        End With
        With sqlQuery.Where.Parts
            ' Reports are selected by a bit test of field 90005 against the category flags.
            .Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), nCategory, True))
        End With

        Return DataBlock.GetDataEngine.GetListNew(sqlQuery).Rows

    End Function

    ''' <summary>
    '''   Um eine Where-Bedingung zu erweitern
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="strSQL">
    '''   Anfrage, die einen Bericht ausführen kann
    ''' </param>
    ''' <param name="strWhere">
    '''   Notwendiger Where-Teil für die Ausführung
    ''' </param>
    ''' <returns>
    '''   Sql-Anfrage
    ''' </returns>
    ''' <remarks>
    '''   <para>13.04.2011</para>
    ''' </remarks>
    Public Function AppendWhereClause(DataBlock As clDataBlock, strSQL As String, strWhere As String) As String
        Dim SQLObj As New clSQLSplit

        ' A filter that is empty or whitespace only returns the SQL untouched, without passing it
        ' through clSQLSplit.
        If Trim(strWhere) <> "" Then
            SQLObj.SQLInputString = strSQL
            SQLObj.AppendSQLWhere(strWhere)

            'prepare for processing
            Return SQLObj.SQLOutputString
        End If

        'normal case: nothing to do, pass through instantly
        Return strSQL

    End Function

    Function ParseUserParameters(oDataBlock As clDataBlock, oVBA As clVBA, strSQL As String, Optional bNonInteractive As Boolean = False, Optional oParameterCache As ReportParameterCache = Nothing) As String
        ' Without a script context, a new clVBA is created for this call only.
        If oVBA Is Nothing Then oVBA = New clVBA(oDataBlock, "clReportEventHandler:InitEventHandling", oParameterCache)
        strSQL = clExpressionHelper.ProcessSQLAndShowDialog(oDataBlock, oVBA, _T("Abfrage-Parameter"), strSQL, bNonInteractive)
        Return strSQL
    End Function

    Public Function GetTypeOfReport(DataBlock As clDataBlock, reportIdentifier As clRowIdentifier) As Type
        Dim reportObj As New clReportData(DataBlock, reportIdentifier)
        Select Case reportObj.ReportType
            Case enReportType.enRT_ActiveReports, enReportType.enRT_ActivePageReports
                Return GetType(clActiveReport)
            Case enReportType.enRT_Word
                ' Word reports use the 2007 variant whenever ucWinWord2007 allows it.
                If (ucWinWord2007.CanUseWW2007) Then
                    Return GetType(clWinWord2007Report)
                Else
                    Return GetType(clWordReport)
                End If
            Case enReportType.enRT_Query
                Return GetType(clDataReport)
            Case enReportType.enRT_PDFMerge
                Return GetType(clPDFReport)
            Case enReportType.enRT_HTMLMerge
                Return GetType(clHTMLReport)
            Case enReportType.enRT_MetaReport
                Return GetType(clMetaReport)
            Case enReportType.enRT_SimpleRtfOrDocx
                Return GetType(clSimpleRtfOrDocXReport)
            Case enReportType.enRT_A2A
                Return GetType(clA2AReport)
            Case enReportType.enRT_SelectReport
                Return GetType(clSelectReportReport)
            ' Types not listed here give Nothing, and the export list then falls back to all
            ' formats.
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function GetSupportedExportTypesOfReport(DataBlock As clDataBlock, reportIdentifier As clRowIdentifier) As enExportFormat()
        Dim tp As Type = GetTypeOfReport(DataBlock, reportIdentifier)
        If (tp IsNot Nothing) Then
            ' Looks for a static, parameterless GetSupportedExportFormats on the report type,
            ' public or not. Types without it get the full list below.
            Dim mtd As Reflection.MethodInfo = tp.GetMethod("GetSupportedExportFormats", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing)
            If (mtd IsNot Nothing) Then
                Return CType(mtd.Invoke(Nothing, {}), enExportFormat())
            End If
        End If
        Return New enExportFormat() {enExportFormat.DOC, enExportFormat.TIFF, enExportFormat.XLS, enExportFormat.XLSX, enExportFormat.CSV, enExportFormat.PDF, enExportFormat.HTML, enExportFormat.MAIL}
    End Function

    Public Function GetSupportedExportTypesOfReportArray(DataBlock As clDataBlock, reportIdentifier As clRowIdentifier) As Object(,)
        Dim etyp() As enExportFormat = GetSupportedExportTypesOfReport(DataBlock, reportIdentifier)
        ' One row per format, with the columns owner, format and description. Eight formats give
        ' an 8 by 3 array with upper bounds 7 and 2.
        Dim ob(etyp.Length - 1, 2) As Object
        Dim ss As String = reportIdentifier.Owner
        Dim i As Integer = 0

        For Each v As enExportFormat In etyp
            ob(i, 0) = ss
            ob(i, 1) = v
            ' Every returned format must carry a DescriptionAttribute, because element 0 of the
            ' attribute list is read directly.
            ob(i, 2) = DirectCast(v.GetType().GetField([Enum].GetName(v.GetType(), v)).GetCustomAttributes(GetType(DescriptionAttribute), False)(0), DescriptionAttribute).Description
            i += 1
        Next
        Return ob
    End Function


    Function GetIconName(nType As enReportType) As String
        Select Case nType
            Case enReportType.enRT_ActiveReports
                Return "reportdesign"
            Case enReportType.enRT_Word
                Return "word"
            Case enReportType.enRT_Query
                Return "table"
            Case enReportType.enRT_PDFMerge
                Return "pdf"
            Case enReportType.enRT_HTMLMerge
                Return "ebrief"
            Case enReportType.enRT_MetaReport
                Return "preview"
            Case enReportType.enRT_A2A
                Return "a2a"
            Case enReportType.enRT_SelectReport
                Return "selectreport"
            Case Else
                ' ActivePageReports and every other unlisted type use the generic icon.
                Return "bericht"
        End Select
    End Function

#End Region

#Region "Old To New Address Model With Join"

    ''' <summary>
    ''' Matches either a KU_, BE_ or ID_ field name with an optional AS or = in front, or a star at
    ''' the start, after a comma or after a dot. Group "after" follows in both cases and is written
    ''' back unchanged.
    ''' </summary>
    Private regexFieldsToModify As New Regex("((?<as>\bAS\b)?\s*(?<fld_assign>=)?\s*\b(?<fld>(?<stblname>KU|BE|ID)_[A-Z0-9]+)\b|(?<before_star_separator>,\s*|^\s*|\.)\s*(?<fld>\*))\s*(?<after>[=\s,\)\+])", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)
    Private regexCaseWhenEndBlockSplitter As New Regex("(\bCASE\b|\bEND\b)", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)

    ''' <summary>
    ''' Entfernt die KU_oder BE_ Felder aus der Select_Liste der Berichte und fügt die <p />
    ''' Adress Table dazu an, wenn es einen dazugehörigen Join für diese Gibt
    ''' </summary>
    ''' <param name="oDataBlock">Datablock mit den Eigenschaften der Berichte</param>
    ''' <param name="strSql">Abfrage mit KU_ oder BE_ Feldern</param>
    ''' <param name="strReportID">Der zu überarbeitende Bericht</param>
    ''' <param name="oCodeItems">Die Codes, welche in Frage kommen, um in den Joins vorzukommen</param>
    ''' <returns>Das geänderte Sql-Statement</returns>
    Public Function ConvertQueryFromOldToNewAddressModelWithJoin(oDataBlock As clDataBlock, strSql As String, strReportID As String, oCodeItems As clCodeItems) As String

        'Alle relevanten Felder sammeln, welche in Code-Variablen im Where-Teil auftauchen 
        Dim lstAllUsedFields = GetUsedFieldIDsOfReport(oDataBlock, oCodeItems, strReportID)

        Return ConvertQueryFromOldToNewAddressModelWithJoin(oDataBlock, strSql, lstAllUsedFields)
    End Function

    Public Function ConvertQueryFromOldToNewAddressModelWithJoin(oDataBlock As clDataBlock, strSql As String, lstAllUsedFields As List(Of String)) As String
        Dim SQLObj As New clSQLSplit()
        SQLObj.SQLInputString = strSql


        ' Static keeps the old-to-new field name map for the whole process. It is read on the
        ' first call only, so later changes to the field map are not seen here.
        Static dctFieldReplacements As Dictionary(Of String, String) = FieldMap.GetMapOldRealFieldNamesToNewRealFieldNames()
        Dim lstJoins As New List(Of String)
        ' The trailing space lets a field or star at the very end of the select list match,
        ' because the pattern needs one of =, whitespace, comma, ) or + right after it.
        Dim strSelect As String = SQLObj.SQLSelect & " " ' Ein abschließendes Leerzeichen verhindert getrennte Zeichenklassen
        Dim strNewSelect As New Text.StringBuilder
        Dim nCaseBlockDepth As Integer = 0
        Dim nIdxCaseBlockStart As Integer = 0
        Dim arrPositionSinceCaseClosed As New List(Of Drawing.CharacterRange)
        Dim bMatchInPossiblyNestedCaseWhenEndConstruct As Boolean = False

        ' Only the outermost CASE ... END block is cut out as one piece; nested CASE words just
        ' raise the depth. Text before it is converted as a plain select list, and the block
        ' itself with bInsideCase set. Because of Option Compare Text, the keyword test below also
        ' hits lower-case case and end.
        For Each oMatch As Match In regexCaseWhenEndBlockSplitter.Matches(strSelect)
            Dim strKeyword As String = oMatch.Groups(1).Value
            Select Case strKeyword
                Case "CASE"
                    If nCaseBlockDepth = 0 Then
                        ' Hier startet der erste Case-Block. Bis dahin in Steuertabellen-Version ersetzen
                        strNewSelect.Append(ConvertPartFromOldToNewAddressModelWithJoin(dctFieldReplacements, oDataBlock, strSelect.Substring(nIdxCaseBlockStart, oMatch.Index - nIdxCaseBlockStart), lstAllUsedFields, lstJoins, False, bMatchInPossiblyNestedCaseWhenEndConstruct))
                        bMatchInPossiblyNestedCaseWhenEndConstruct = False
                        nIdxCaseBlockStart = oMatch.Index

                    End If
                    nCaseBlockDepth += 1

                Case "END"
                    nCaseBlockDepth -= 1
                    If nCaseBlockDepth = 0 Then
                        ' Beim endenden Case-Block normal ersetzen
                        strNewSelect.Append(ConvertPartFromOldToNewAddressModelWithJoin(dctFieldReplacements, oDataBlock, strSelect.Substring(nIdxCaseBlockStart, oMatch.Index + oMatch.Length - nIdxCaseBlockStart), lstAllUsedFields, lstJoins, True, False))
                        nIdxCaseBlockStart = oMatch.Index + oMatch.Length
                        ' The next plain segment directly follows an END, which changes how a star
                        ' at its start is treated.
                        bMatchInPossiblyNestedCaseWhenEndConstruct = True
                    End If

            End Select
        Next

        'Strecke vom letzten Case-Block (bzw. alles, wenn kein Case)
        strNewSelect.Append(ConvertPartFromOldToNewAddressModelWithJoin(dctFieldReplacements, oDataBlock, strSelect.Substring(nIdxCaseBlockStart), lstAllUsedFields, lstJoins, False, bMatchInPossiblyNestedCaseWhenEndConstruct))


        ' erst das SQL abändern und dann die Joins in das SQL einfügen
        If SQLObj.SQLSelect <> strNewSelect.ToString Then
            ' Joins are added only when the select list really changed, so a query without
            ' convertible fields comes back only trimmed.
            For Each strJoin In lstJoins
                SQLObj.SQLFrom &= vbNewLine & strJoin
            Next
            SQLObj.SQLSelect = strNewSelect.ToString
            strSql = SQLObj.SQLOutputString
        End If

        Return strSql.Trim
    End Function


    Private Function ConvertPartFromOldToNewAddressModelWithJoin(replacementFields As Dictionary(Of String, String), oDataBlock As clDataBlock, strSelectList As String, lstAllUsedFields As List(Of String), lstJoins As List(Of String), bInsideCase As Boolean, bAfterCaseEnd As Boolean) As String

        ' Returns Nothing when the field has no mapping or its prefix is not KU, BE or ID. Each
        ' prefix gets one LEFT JOIN on the address table, aliased Addr plus prefix, and it is
        ' added to lstJoins only once. Example: a mapped KU_Name gives "KU_Name = AddrKU.<real
        ' name>", so the old name stays as column name. Standalone gives only " AddrKU.<real
        ' name>".
        Dim GetNewFieldName = Function(strFieldName As String, bStandalone As Boolean) As String
                                  Dim strConsolidatedFieldID As String = Nothing
                                  If Not replacementFields.TryGetValue(strFieldName, strConsolidatedFieldID) Then Return Nothing

                                  Dim strPrefix As String = strFieldName.Split("_"c)(0)
                                  Select Case strPrefix
                                      Case "KU", "BE", "ID"
                                          Dim strTableRecipient As String = "Addr" & strPrefix

                                          Dim strJoin As String = "LEFT JOIN Agentur_AD_Adressen AS " & strTableRecipient & " ON " & strTableRecipient & ".AD_ID=" & strPrefix & "_AddressID AND " & strTableRecipient & ".AD_Owner=" & strPrefix & "_Owner"
                                          If Not lstJoins.Contains(strJoin) Then
                                              lstJoins.Add(strJoin)
                                          End If

                                          Return If(bStandalone, " ", strFieldName & " = ") & strTableRecipient & "." & FieldMap(strConsolidatedFieldID).RealFieldName
                                      Case Else
                                          Return Nothing
                                  End Select
                              End Function

        Return regexFieldsToModify.Replace(strSelectList,
            Function(oMatch As Match) As String
                ' A name after AS is an alias and is kept. Outside a CASE block, a name directly
                ' followed by = is the target of a "name = expression" column alias and is kept as
                ' well.
                If oMatch.Groups("as").Success OrElse (
                    Not bInsideCase AndAlso oMatch.Groups("after").Success AndAlso oMatch.Groups("after").Value.Trim() = "=") Then
                    Return oMatch.Value
                End If

                Dim strBefore As String = oMatch.Value.Left(oMatch.Groups("fld").Index - oMatch.Index)

                ' A star is only expanded when the report has a used-field list. Each mapped field
                ' from that list is appended after the star, e.g. "*" becomes "*, KU_Name =
                ' AddrKU.<real name>".
                If oMatch.Groups("fld").Value.Trim() = "*" AndAlso lstAllUsedFields IsNot Nothing Then
                    ' A star after a comma or a dot is always expanded. One at the start of a
                    ' segment is expanded only when that segment does not directly follow a CASE
                    ' ... END block.
                    If oMatch.Groups("before_star_separator").Value.Trim().IsAnyOf(",", ".") OrElse Not bAfterCaseEnd Then
                        ' Generelle SELECT-Liste oder "Jede Spalte weiter hinten, welche nach der CASE-END-Klammer steht"
                        ' Kann ein KU_ oder BE_ - Feld oder eine Gruppe davon und muss zur aktuellen Ersetzungstabelle gefiltert werden
                        Dim strAppendSelect As String = ""
                        For Each strSingleFieldName In lstAllUsedFields
                            Dim strSingleNewFieldName As String = GetNewFieldName(strSingleFieldName, bInsideCase)

                            If strSingleNewFieldName IsNot Nothing Then
                                strAppendSelect = strAppendSelect & ", " & strSingleNewFieldName
                            End If

                        Next
                        Return strBefore & "*" & strAppendSelect & oMatch.Groups("after").Value
                    Else
                        ' Es wird nicht in der SELECT-Liste geändert, sondern bereits in einem CASE-END-Construct (Wenn *, dann nach Komma oder Punkt) oder
                        '   nach der CASE-END-Klammer und vor dem FROM
                        Return oMatch.Value
                    End If
                Else
                    ' Inside a CASE block, or right after =, only the new expression may stand
                    ' there. Elsewhere the old name is kept as an alias in front of it.
                    Dim bAssign As Boolean = bInsideCase OrElse oMatch.Groups("fld_assign").Success
                    Dim strNewFieldNameAssignment As String = GetNewFieldName(oMatch.Groups("fld").Value, bAssign)
                    If strNewFieldNameAssignment IsNot Nothing Then Return strBefore & strNewFieldNameAssignment & oMatch.Groups("after").Value Else Return oMatch.Value
                End If
            End Function)
    End Function

    Private Function GetUsedFieldIDsOfReport(oDataBlock As clDataBlock, oCodeItems As clCodeItems, strReportID As String) As List(Of String)
        ' Takes the first code item of this report row with code type ReportUsedFields. Without
        ' one the method returns Nothing, and star expansion is then skipped.
        Dim lstUsedFieldLists As List(Of String) = oCodeItems.Where(Function(x) x.Table = "90" AndAlso x.Identifier.Key = strReportID).Select(Function(x) x).ToList.Where(Function(x) x.CodeType = "ReportUsedFields").Select(Function(x) x.GetList(oDataBlock, False)).FirstOrDefault()

        If lstUsedFieldLists Is Nothing Then
            Return Nothing
        Else
            Dim lstFieldIDs As New List(Of String)
            For Each strCode As String In lstUsedFieldLists
                For Each oMatch As Match In goMatchIxbeRenFieldName.Matches(strCode)
                    lstFieldIDs.Add(oMatch.Value)
                Next
            Next
            ' Names are made unique case-insensitively, so a field used in several code lines
            ' yields one column.
            Return lstFieldIDs.Distinct(StringComparer.CurrentCultureIgnoreCase).ToList
        End If
    End Function

    ''' <summary>
    ''' Matches names such as KU_Name: a letter, a letter or digit, an underscore, then at least one
    ''' letter or digit.
    ''' </summary>
    Private goMatchIxbeRenFieldName As New Regex("[A-Z][A-Z0-9]_[A-Z0-9]+", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.Singleline)

#End Region

#Region "Check for User Press Cancel Button "
    ''' <summary>
    '''   Kontrolliert, ob der Anwender vor dem Startdialog Abbruch
    '''   gedrückt hat.
    ''' </summary>
    ''' <param name="ParameterCache"></param>
    ''' <returns>
    '''   Wert zurück geben, der bezeigt, ob der Benutzer den Vorgang 
    '''   abgebrochen hat.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function IsUserCanceled(ParameterCache As ReportParameterCache) As Boolean
        If ParameterCache Is Nothing Then Return False

        Return ParameterCache.ContainsKey("UserCanceled")
    End Function
#End Region

#Region "Check Datablock for stationary report "

    ''' <summary>
    '''   Ermittelt einen Identifier des Briefpapiers.
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock, der zur Identifikation verwendet wird
    ''' </param>
    ''' <param name="strReportStationaryID"></param>
    ''' <returns>
    '''   RowIdentifier des gefundenen Datensatzes
    ''' </returns>
    ''' <remarks>
    '''
    ''' </remarks>
    ''' <history>
    '''   22.02.2012 #28856 neue Sonderbehandlung "Standard" für Beteiligungsschreiben
    ''' </history>
    Friend Function GetStationaryReportIdFromReportID(DataBlock As clDataBlock, strReportStationaryID As String) As clRowIdentifier
        Dim strProductStationaryID As String

        If String.IsNullOrEmpty(strReportStationaryID) Then Return Nothing

        Dim RiStationaryReport As clRowIdentifier
        ' For any ID but "Standard", this identifier is returned as is, without checking that the
        ' report exists. "Standard" replaces it below with the product's stationary.
        RiStationaryReport = New clRowIdentifier(strReportStationaryID, xtbl.RE.Table)

        ' 28.02.2012 #28856 
        If strReportStationaryID = cstrUseStandardReport Then
            'Briefpapier entsprechend Produkt aus Datablock (noch nicht ohne angelegte Objekte möglich)
            'Wenn kein Produkt im Datenblock steht, oder wenn Bericht nicht vorhanden, leeres Briefpapier
            'Ggf. erfolgen hier weitere Tests/Initialisierungen -> DataBlock.GetRow(Beteiligung) und DataBlock.GetRow(Vertrag)

            Dim strRowID_Beteiligung As String = Nothing
            If Not DataBlock.Rows.ContainsKey(xtbl.PR.Table) AndAlso DataBlock.Rows.ContainsKey(xtbl.VT.Table) Then
                strRowID_Beteiligung = DataBlock("20999").ValueStringNullable
            ElseIf Not DataBlock.Rows.ContainsKey(xtbl.PR.Table) AndAlso DataBlock.Rows.ContainsKey(xtbl.VT.Table) Then
                strRowID_Beteiligung = DataBlock("80999").ValueStringNullable
            End If

            ' The share row is fetched into the block before the product row is checked.
            If Not String.IsNullOrEmpty(strRowID_Beteiligung) Then
                'Initialisieren, Kollisionen mit existierendem Kontext/Beteiligung vermeiden
                DataBlock.GetRow(strRowID_Beteiligung, strRowID_Beteiligung, "21", False, False)
            End If

            'Produkt-Kontext und Briefpapier-ID ermitteln
            If DataBlock.Rows.ContainsKey(xtbl.PR.Table) AndAlso DataBlock.Rows(xtbl.PR.Table).ContainsField("21892") Then

                ' The product row must hold field 21892. An empty value there means no stationary
                ' at all, rather than a fallback.
                strProductStationaryID = DataBlock.Rows(xtbl.PR.Table).FieldData("21892").ValueString
                If String.IsNullOrEmpty(strProductStationaryID) Then
                    TraceInfo("mdReport.CreateStationaryFromReportID: PR_StationaryID is empty")
                    Return Nothing
                End If

                RiStationaryReport = New clRowIdentifier(strProductStationaryID, xtbl.RE.Table)
            Else
                TraceInfo("Briefpapier 'Standard' aber kein Produkt/Vertrag oder Beteiligung im Datablock gesetzt => Leeres Briefpapier")
                Return Nothing
            End If
        End If

        Return RiStationaryReport
    End Function

    ''' <summary>
    '''   Aus der StationarReportID das Workbook
    '''   befüllen, falls es existiert (Briefpapier übergeben)
    ''' </summary>
    ''' <param name="DataBlock">
    '''   Datenblock
    ''' </param>
    ''' <param name="riStationaryReport">
    '''   Id Briefpapier
    ''' </param>
    ''' <returns>
    '''   Den Stream für das Briefpapier abfüllen
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function CreateStationaryFromReportID(DataBlock As clDataBlock, riStationaryReport As clRowIdentifier) As clStationaryPdfPages
        If riStationaryReport Is Nothing OrElse Not IsValidIdentifier(riStationaryReport) Then Return Nothing
        ' MakeKey returns Nothing when the stationary filter does not refer to the product key
        ' field. Such results are never cached.
        Dim Key As String = clStationaryPdfPages.MakeKey(DataBlock, riStationaryReport.Key)

        'Check cache, if enabled
        Dim oItem As clStationaryPdfPages = Nothing
        ' A cache size below 1 switches the cache off for both reading and adding.
        If Settings.DBProps.MaxStationaryCacheEntries.Value >= 1 Then
            oItem = clStationaryPdfPages.GetCached(DataBlock, Key)
        End If
        If oItem IsNot Nothing Then
            Return oItem
        End If

        'Create new stationary
        Try
            Dim oRow As clRowData = DataBlock.GetRow(riStationaryReport)

            'Briefpapier aufbauen
            Dim oStationaryJob As New clPrintJob(DataBlock, CType(oRow.Clone(), clRowIdentifier))
            Dim strError As String = Nothing

            ' The stationary report runs on its own single-threaded-apartment thread, while the UI
            ' thread keeps handling messages through DoEvents.
            Dim oT As New Threading.Thread(
                 Sub()
                     Try
                         oStationaryJob.Output = "Datei: PDF Export"
                         strError = oStationaryJob.LoadAndRunReport(True)

                         If Not TypeOf oStationaryJob.Report Is IExportPagesAsPdf Then
                             If oStationaryJob.Report IsNot Nothing Then ShowError(_TF("Dieser Berichtstyp kann nicht als Briefpapier verwendet werden{0}", If(IsNotEmpty(strError), " - " & strError & ")", "")))
                             Exit Sub
                         End If

                         Dim oPdf As IExportPagesAsPdf = CType(oStationaryJob.Report, IExportPagesAsPdf)
                         Try
                             ' Up to four pages are rendered; the page selection later reads only
                             ' the first three.
                             oItem = oPdf.CreateStationaryPagesPdf(1, 4)
                         Catch ex As Exception
                             strError = "clActiveReport-Fehler in CreatePageMetafiles: " & ex.ToString()
                             oItem = Nothing
                         End Try
                     Catch ex As Exception
                         strError = ex.Message
                     Finally
                         If oStationaryJob.Report IsNot Nothing Then oStationaryJob.Report.DisposeObjects()
                     End Try
                 End Sub)
            oT.SetApartmentState(Threading.ApartmentState.STA)
            oT.Start()
            TraceInfo("Warte auf Briefpapier-Thread")
            Dim waitStart As DateTime = DateTime.Now
            ' The wait ends after 60 seconds at most, checking the thread every 50 ms. The method
            ' then goes on with whatever the thread has set by then.
            Do While (DateTime.Now - waitStart).TotalSeconds < 60
                If oT.Join(50) Then Exit Do
                Application.DoEvents()
            Loop

            If String.IsNullOrEmpty(strError) AndAlso oItem IsNot Nothing Then
                ' A stationary with zero pages counts as none.
                If oItem.Count = 0 Then oItem = Nothing
            ElseIf MakeText(strError).Contains("lieferte keine Daten") Then
                ' A stationary report without data is only traced as a warning; all other errors
                ' are shown.
                TraceWarn("Der Briefpapier-Bericht " & riStationaryReport.Key & strError)
            Else
                ShowError(_TF("Der Briefpapier-Bericht {0} konnte nicht ausgeführt werden {1}", riStationaryReport.Key, strError))
            End If

            'Add to cache, if changed
            If (oItem IsNot Nothing AndAlso Settings.DBProps.MaxStationaryCacheEntries.Value >= 1 AndAlso Key IsNot Nothing) Then clStationaryPdfPages.AddToCache(DataBlock, Key, oItem)

            ' The caller owns one reference to the returned item. A cached item holds a second one
            ' for the cache.
            Return oItem
        Catch ex As Exception
            ShowError(ex)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Export as PDF"
    Friend Interface IReEditableDocument
        Property DocumentBytes() As Byte()
    End Interface

    Public Interface IExportPagesAsPdf
        Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages
    End Interface

    ''' <summary>
    ''' Exports with intention Saving, never Printing or Archiving.
    ''' </summary>
    Public Sub ExportPdfToMemoryStream(report As IReport, memStm As MemoryStream)
        report.Export(enExportFormat.PDF, memStm, enExportIntention.Saving)
    End Sub

#End Region

#Region "Logo Convert Foxit"
    Friend Sub SaveMetafileToDisk(ByVal mf As Drawing.Imaging.Metafile, ByVal path As String)
        Dim bytes As Byte() = GetMetafileBytes(mf)
        ' An existing file at path is overwritten.
        System.IO.File.WriteAllBytes(path, bytes)
        bytes = Nothing
    End Sub

    Friend Function GetMetafileBytes(ByVal mf As Drawing.Imaging.Metafile) As Byte()
        ' GetHenhmetafile leaves its Metafile unusable, so the handle is taken from a clone and
        ' the caller's metafile stays valid.
        Dim clone As Drawing.Imaging.Metafile = mf.Clone()
        Dim hEmf As IntPtr = clone.GetHenhmetafile()
        ' Called with size 0 and no buffer, GetEnhMetaFileBits returns the needed byte count. The
        ' second call fills the buffer.
        Dim bufferSize As Integer = GetEnhMetaFileBits(hEmf, 0, Nothing)
        Dim buffer(bufferSize - 1) As Byte
        Dim res As Integer = GetEnhMetaFileBits(hEmf, bufferSize, buffer)
        If res <= 0 Then Throw New System.SystemException("GetEnhMetaFileBits failed")
        ' The handle from GetHenhmetafile belongs to the caller and is released here.
        If Not DeleteEnhMetaFile(hEmf) Then Throw New System.SystemException("Fail DeleteEnhMetaFile")
        clone.Dispose()
        Return buffer
    End Function

    ''' <summary>
    ''' With the Unicode charset, the call binds to the wide-character variant of SetDefaultPrinter.
    ''' </summary>
    <Runtime.InteropServices.DllImport("winspool.drv", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Function SetDefaultPrinter(ByVal pszPrinter As String) As Boolean

    End Function

    <Runtime.InteropServices.DllImport("gdi32")> Public Function GetEnhMetaFileBits(ByVal hemf As IntPtr, ByVal cbBuffer As Integer, ByVal lpbBuffer As Byte()) As Integer
    End Function

    <Runtime.InteropServices.DllImport("gdi32")> Public Function DeleteEnhMetaFile(ByVal hemfbitHandle As IntPtr) As Boolean
    End Function


#End Region


#Region "Server-Functions"
    Friend Function ExecuteAtWebserver(oDataBlock As clDataBlock, strReportID As String, strSQL As String,
                                       strWhereClause As String, nAddressUsage As Integer, strMode As String, strOutput As String)
        Dim lstObjects As List(Of clRowData.clFieldData) = Nothing
        ' The query is built only to collect the filter objects in lstObjects. The returned SQL is
        ' not used, and strSQL is sent as passed.
        BuildReportQuery(oDataBlock, strSQL, strWhereClause, Nothing, Nothing, 0, False, -1, lstObjects, True, nAddressUsage)

        Dim riDefaultContext As clRowIdentifier = Nothing
        If lstObjects IsNot Nothing AndAlso lstObjects.Count > 0 Then
            ' The first two characters of the first field ID name the context table, and its owner
            ' comes from that table's field ending in 999. Example: a first field 20000 gives
            ' table 20 and owner field 20999.
            Dim strContextTableID As String = lstObjects(0).FieldID.Substring(0, 2)

            Dim strOwner As String = lstObjects.Where(Function(x) x.FieldID.StartsWith(strContextTableID) AndAlso x.FieldID.EndsWith("999")).Select(Function(x) x.ValueString()).FirstOrDefault()
            riDefaultContext = New clRowIdentifier(lstObjects(0).ValueString, strOwner, strContextTableID)
        End If
        ' An empty key counts as no context and is sent as null in the URL.
        If riDefaultContext IsNot Nothing AndAlso IsEmpty(riDefaultContext.Key) Then
            riDefaultContext = Nothing
        End If

        Dim arr As New List(Of Newtonsoft.Json.Linq.JArray)
        For Each Row As clRowData In oDataBlock.Rows.Values
            ' Each entry is owner, key and table ID. Keys of integer and auto-counter tables go
            ' out as JSON numbers, all others as strings.
            arr.Add(New Newtonsoft.Json.Linq.JArray(Row.Identifier.Owner, If(((Row.Table.KeyField.FieldType = enFieldType.enInt) OrElse (Row.Table.KeyField.FieldType = enFieldType.enAutoCounterInt)), MakeInt(Row.Identifier.Key), Row.Identifier.Key), Row.Identifier.TableID))
        Next

        Dim data = New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("selected_rows", arr),
                                                    New Newtonsoft.Json.Linq.JProperty("query", strSQL),
                                                    New Newtonsoft.Json.Linq.JProperty("filter", strWhereClause))
        Return ExecuteMwApiMethod($"document/CreatePreview/{strReportID}/{If(riDefaultContext Is Nothing, "null", riDefaultContext.WebFullID)}/mode:{strMode}/output:{strOutput}", System.Text.Encoding.UTF8.GetBytes(data.ToString), Nothing)
    End Function

#End Region

#Region "Berichtscode auswerten"
    Friend Function EvaluateReportCode(oVba As clVBA, strLine As String, FetchData As BaseScript.FetchDataDelegate, Optional oPrintJob As clPrintJob = Nothing)
        Dim scr As New clSingleLineScript(oVba, strLine, "", "eAgentur.mdBaseScripts.EvaluateReportCodeBaseScript")
        Try
            ' The print job is available to the script under the name "job".
            If oPrintJob IsNot Nothing Then scr.AdditionalObjects("job") = oPrintJob
            Return scr.Execute(oVba.GetDataBlock, FetchData)
        Catch ex As Exception
            ' Script errors are traced and yield Nothing, so a failing report line does not stop
            ' the caller.
            TraceInfo("EvaluateReportCode: Error evaluating " & strLine & ": " & ex.Message)
            Return Nothing
        End Try

    End Function
#End Region


    Public Function ExtractHardCodedCustomFieldsFromWebQuery(strSQL As String) As List(Of String)
        Dim lstResult As New List(Of String)
        If IsNotEmpty(strSQL) Then
            ' Matches names made of t, two arbitrary characters, a type word and two digits, for
            ' example txxint07. Every occurrence is added, duplicates included.
            For Each oMatch As Match In Regex.Matches(strSQL, c_strPostgresCustomFieldRegex, RegexOptions.IgnoreCase)
                lstResult.Add(oMatch.Value)
            Next
        End If
        Return lstResult
    End Function

    Friend Function AddStationaryToPdf(pdfBytes As Byte(), stationary As clStationaryPdfPages) As Byte()
        Using oPdf As New garveLin.Net.Tools.Pdf(pdfBytes)
            ' Every output page gets a stationary page as an underlay layer. Page 1 uses the
            ' first, even pages the second, and odd pages from 3 on the third, limited by the
            ' stationary's page count.
            For nPage As Integer = 1 To oPdf.PageCount
                Dim page As ReadonlyImportablePdfPage = stationary.GetImportablePage(nPage)
                oPdf.GetUnderContentWritablePage(nPage).AddImportedPageAsLayer(page, "Stationary")
            Next
            Return oPdf.GetResultPdfBytes()
        End Using
    End Function

#Region "PlaceHolder-Interface"

    ''' <summary>
    '''   Interface für die Stringersetzung bei Massenausgaben
    ''' </summary>
    ''' <remarks>
    '''   <para>03.09.2011</para>
    ''' </remarks>
    Public Interface IEmailReport

        ''' <summary>
        '''   Bestücke einem Text mit den Ersetzungswerten aus dem Datenblock
        ''' </summary>
        ''' <param name="text">
        '''   Text
        ''' </param>
        ''' <returns>
        '''   Ersetzter Text
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        '''   26.11.2012  Lorem Ipsum-Platzhalter entfernen (#35611)
        ''' </history>
        Function FillPlaceholders(text As String) As String
    End Interface
#End Region

#Region "Common Report Interface"

    Public Interface IReport

        ''' <summary>
        '''   Druck-Funktion
        ''' </summary>
        ''' <param name="strPrinter">
        '''   Name des Druckers
        ''' </param>
        ''' <param name="lFirstPages">
        '''   Anzahl der auszugebenden Berichtsseiten
        ''' </param>
        ''' <returns>
        '''   Wenn das Drucken Fehlerfrei durchgeführt werden konnte
        ''' </returns>
        ''' <remarks></remarks>
        Function Print(strPrinter As String, lFirstPages As Integer) As Boolean

        ''' <summary>
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function RunReport() As Boolean

        Function MakeExportFilename(lType As enExportFormat, strFileName As String) As String
        Sub Export(lType As enExportFormat, oStream As Stream, eExportIntention As enExportIntention)
        Function ExportAsEMail() As System.Net.Mail.AlternateView
        Function GetImage() As Bitmap
        Sub DisposeObjects()
        ReadOnly Property DocumentExportMetaInformation() As clDocumentExportMetaInformation
        ReadOnly Property AvailableExportFormats() As enExportFormat()

    End Interface

    Public Interface IParentReportInfo
        ReadOnly Property ParameterCache() As ReportParameterCache

        ReadOnly Property ReportLevel() As Integer

    End Interface

#End Region

End Module
