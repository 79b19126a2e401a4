' Shows a grid of records from one table, filtered either by a join to a source row or by a
' transaction number. The constructor stores the table, join, row identifier and transaction.
' Loading the form runs LoadRecords, which picks a fixed field list for the table ID and builds
' the grid columns, some of them as drill-down, record or file links. It then adds the filter,
' counts all matching rows with a separate count query, and fetches at most 100 rows unless the
' all-records box is checked. Toggling that box runs LoadRecords again, first asking for
' confirmation when the full set is far larger than the loaded page.
Imports System.ComponentModel


Partial Public Class frmDrillDown
    Inherits frmManagedForm

    ''' <summary>
    ''' These four fields are set by the parameterized constructor, and LoadRecords reads them on
    ''' every load.
    ''' </summary>
    Public Table As TableMap.Entry
    Public Join As JoinMapEntry
    Public FilterID As clRowIdentifier
    Public Transaction As Integer


#Region "Funktionen"
    ''' <summary>
    ''' This designer constructor sets none of the public fields.
    ''' </summary>
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Sub New(ByVal oDatablock As clDataBlock,
                   ByVal strTable As String,
                   ByVal oJoin As JoinMapEntry,
                   ByVal oID As clRowIdentifier,
                   ByVal nTransaction As Integer)
        MyBase.New(oDatablock, True)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
        ' strTable is a table ID that is resolved through the datablock's TableMap.
        Table = oDatablock.TableMap(strTable)
        Join = oJoin
        FilterID = oID
        Transaction = nTransaction


    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' MyBase.OnLoad raises Load, so LoadRecords and its SetTitle run before the translation
        ' and the title call below.
        MyBase.OnLoad(e)
        TranslateControl(Me)
        SetTitle(_T("DrillDown", Nothing))
    End Sub

    Private Sub frmDrillDown_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadRecords()
    End Sub

    Private Const nMaxQueryRecords As Integer = 100
    ''' <summary>
    ''' Int32.MinValue marks "not loaded yet" for this counter and for nAllRecords, so the checkbox
    ''' handler skips its prompt until a load has finished.
    ''' </summary>
    Private nDisplayedRecords As Integer = Int32.MinValue

    Private nAllRecords As Integer = Int32.MinValue

    Private Sub cbAllRecords_CheckedChanged(sender As Object, e As EventArgs) Handles cbAllRecords.CheckedChanged
        ' The prompt is only considered when the count is known and the last load hit the cap. The
        ' division is floating point: with 150000 rows, 150000 / 100 = 1500 > 1000, so the user is
        ' asked; with 50000 rows, the ratio is 500 and there is no prompt.
        If nAllRecords > 0 AndAlso nDisplayedRecords = nMaxQueryRecords Then
            If nAllRecords / nDisplayedRecords > 1000 Then
                Dim nRet As enDialogResult = ShowInfo(_T("Alle Daten laden", Nothing),
                                     _T("Wollen Sie alle Daten laden, dass kann unter Umständen etwas länger dauern?", Nothing),
                                     Nothing, Nothing,
                                     {_T("Ja", Nothing),
                                      _T("Nein", Nothing)})
                ' Any answer other than Yes keeps the rows already shown.
                If nRet <> enDialogResult.Yes Then Exit Sub

            End If
        End If

        LoadRecords()
    End Sub


    ''' <summary>
    ''' Rebuilds the query, the columns and the data from scratch on each call, so it can be run
    ''' again when the checkbox changes.
    ''' </summary>
    Private Sub LoadRecords()

        ' Columns are added on every load, so clearing them first stops columns from repeating
        ' after a reload.
        DataGrid.DataSource = Nothing
        DataGrid.Columns.Clear()
        DataGrid.Refresh()

        Dim qry As clSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)

        ' strSum is the field used to filter by transaction. Only the G0 and 6R cases set it.
        Dim strSum As String = Nothing

        qry.From.Table = Table

        Dim fields As New List(Of String)

        ' A table ID not listed here leaves the grid empty and loads nothing.
        Select Case Table.TableID
            Case "34" ' Buchungskopf

                fields.Add("34620") ' Datum
                fields.Add("34720") ' Sollkonto
                fields.Add("34650") ' Habenkonto
                fields.Add("34623") ' Betrag 
                fields.Add("34003") ' Geschäftsjahr
                fields.Add("34009") ' BuchungsNr
                fields.Add("34011") ' Zuordnungsnummer
                fields.Add("34012") ' Belegnummer
                fields.Add("34800") ' Betrag Spesen 

                fields.Add("34005") ' Mandant

                ' The old booking system adds the commission account only when the FieldMap knows
                ' it; the new system adds the commission-booking flag instead.
                If Settings.DBProps.UseNewProvBookingSystem.Value = False Then
                    If FieldMap.ContainsKey("34651") Then fields.Add("34651") ' Provisionskonto
                Else
                    fields.Add("34360") 'Kennzeichen provisionsbuchung
                End If
                fields.Add("34660") ' BP

            Case "51" ' Versicherungsverträge

                fields.Add("51000") ' Versicherungsvertrag_ID
                fields.Add("51650")  ' Jahrespramie
                fields.Add("51802") ' Mandant_ID
                fields.Add("51808") ' Datum letzte Änderung
                fields.Add("51652") ' Hauptfälligkeit
                fields.Add("51800")  ' FehlerID
                fields.Add("51801")  ' Fehlertext
                fields.Add("51654") ' Provisionssatz in %
                fields.Add("51623")  ' Produktbezeichnung

                ' Felder für Customize

                fields.Add("51655")  ' Nettoprämie
            Case "70", "71", "72", "7A" ' Archiv

                ' Field IDs for archive tables come from the archive configuration and are not
                ' fixed here.
                Dim cfg As clArchive.clArchiveConfig = clArchive.GetConfig(Table.TableID)

                fields.Add(cfg.KeyFieldID)
                fields.Add(cfg.StartDateFieldID)
                fields.Add(cfg.EventFieldID)
                fields.Add(cfg.SubjectFieldID)
                fields.Add(cfg.DescriptionFieldID)
                fields.Add(cfg.FileFieldID)
                fields.Add(cfg.WebPublicFieldID)
                fields.Add(cfg.CreatedByFieldID)  ' Bearbeiter

            Case "G0" ' Firma

                fields.Add("G0000") ' Firma ID
                fields.Add("G0620") ' Rechtsform
                fields.Add("G0802") ' Bank IBAN
                fields.Add("G0801") ' Bank Kontonummer
                fields.Add("G0800") ' Bankname
                fields.Add("G0804") ' Swift
                fields.Add("G0808") ' Mahnstufe

                strSum = "G066A"

            Case "6R" ' Schaden


                fields.Add("6R806") ' Schadennummer Versicherer
                fields.Add("6R801") ' Summe Ersatzleistung
                fields.Add("6R620") ' Status
                fields.Add("60661") ' Auszahkreditor ID
                fields.Add("60008") ' Lastertyp
                fields.Add("60003") ' Mandant ID
                fields.Add("6R800") ' Angemeldet am
                fields.Add("6R999") ' Geloescht am

                strSum = "6R66A"

            Case Else
                Exit Sub

        End Select

        ' Each field goes into the query and also gets a grid column. Some field IDs become link
        ' columns that point to another table ID, set a current record or open a file.
        For Each fld As String In fields

            Dim oField As FieldMap.Entry = FieldMap(fld)

            qry.Fields.Add(oField)

            Select Case fld
                Case "34651" ' Provisionskonto
                    DataGrid.AddHyperLinkColumn(oField.FriendlyName, oField.RealFieldName, "51", enLinkType.enDrillDown, -1, "")
                Case "34360" ' Kennzeichen provisionsbuchung
                    DataGrid.AddHyperLinkColumn(oField.FriendlyName, oField.RealFieldName, "60", enLinkType.enDrillDown, -1, "")
                Case "51000" ' Versicherungsvertrag
                    DataGrid.AddHyperLinkColumn(oField.FriendlyName, oField.RealFieldName, "34", enLinkType.enDrillDown, -1, "")
                Case "34620" ' Buchungsdatum
                    DataGrid.AddHyperLinkColumn(oField.FriendlyName, oField.RealFieldName, "20", enLinkType.enSetCurrentRecord, -1, "")
                Case "34650", "51650" ' Habenkonto
                    DataGrid.AddHyperLinkColumn(oField.FriendlyName, oField.RealFieldName, "50", enLinkType.enSetCurrentRecord, -1, "")
                ' These are the file field IDs of the four archive tables, shown as file links.
                Case "70007", "71007", "72007", "7A007"
                    DataGrid.AddHyperLinkColumn(oField.FriendlyName, oField.RealFieldName, Table.TableID, enLinkType.enFile, -1, "")
                Case Else
                    DataGrid.AddColumn(oField.FriendlyName, oField.RealFieldName, oField.GetNETType, oField.FieldFormat, "")
            End Select

        Next

        ' With a join, the row's key and owner are matched against whichever side of the join
        ' belongs to this table. On the second side, the table ID is also matched when Table2Field
        ' is set. Without a join, the transaction filter applies only when Transaction is
        ' positive.
        If Not Join Is Nothing Then
            If Join.Table1 = Table.TableID Then
                qry.Where.AddSimplePart(FieldMap(Join.Field1), FilterID.Key)
                qry.Where.AddSimplePart(FieldMap(Join.Owner1), FilterID.Owner)

            Else
                qry.Where.AddSimplePart(FieldMap(Join.Field2), FilterID.Key)
                qry.Where.AddSimplePart(FieldMap(Join.Owner2), FilterID.Owner)
                If IsNotEmpty(Join.Table2Field) Then qry.Where.AddSimplePart(FieldMap(Join.Table2Field), FilterID.TableID)

            End If

        Else

            ' Filtern nach Transaktion
            If Transaction > 0 Then qry.Where.AddSimplePart(strSum, Transaction)

        End If

        ' The count query takes qry's From and Where and counts the key field, so the total is
        ' known even when only 100 rows are fetched.
        Dim aqry As New clSQLQueryNew(qry.From.Table, enSqlFlags.None)

        aqry.From = qry.From
        aqry.Where = qry.Where
        aqry.Fields.Add(New clSQLQueryNew.clGroupFunctionField(qry.From.Table.KeyField, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        nAllRecords = MakeInt(DataBlock.GetDataEngine().GetValueFromQuery(aqry, False, Nothing, True))

        Dim data As DataTable = Nothing

        ' Unchecked, the query is capped at nMaxQueryRecords. Checked, every row is fetched with
        ' the hourglass cursor shown.
        If Not cbAllRecords.Checked Then

            qry.MaxRecords = nMaxQueryRecords
            data = DataBlock.GetDataEngine.GetDataTableFromQuery(qry.GetSQL, True, Nothing, -1)

        Else

            Using SetHourglass(Me)
                data = DataBlock.GetDataEngine.GetDataTableFromQuery(qry.GetSQL, True, Nothing, -1)
            End Using


        End If

        data.TableName = qry.From.Table.TableID

        DataGrid.DataSource = data

        ' For example, with a cap of 100 and 2500 matches, the label shows 100 of 2500.
        lblDisplayedRecords.Text = _TF("{0} von {1} Datensätzen werden angezeigt", data.Rows.Count, nAllRecords)

        ' The checkbox is hidden when everything already fits, for example 40 rows of 40. No code
        ' shown here makes it visible again.
        If data.Rows.Count = nAllRecords AndAlso nAllRecords <= nMaxQueryRecords Then
            cbAllRecords.Visible = False
        End If

        SetTitle(_T(qry.From.Table.FriendlyName, Nothing))

        ' The checkbox handler reads this value. It equals 100 only when the cap was reached or
        ' exactly 100 rows exist.
        nDisplayedRecords = data.Rows.Count

    End Sub
#End Region

End Class
