' Wraps one data row of either table "P0" or table "I0" and works over the plan rows and items
' linked to it. On each instance, it lists reasons and period dates, finds the parent row, and
' imports source data through clPlanSim. The shared routines do the batch work.
' GenerateTimeseriesFromTemplates creates or updates rows for each selected mandator and template
' pair. UpdateTimeseriesList hands "I0" and "P0" rows to PostenAktualisieren, which runs each
' row's structure query to add child and relation rows. RefreshTimeseries re-imports every flagged
' row together with the rows it references. ImportDataPosten loads items from a spreadsheet, and
' AddMissingReportingDefinitions adds reporting plan rows per product.
Imports System.Data.Common
Imports eAgentur.Net.BankTools
Imports eAgentur.Net.Tools
Imports mimevel.common.Exceptions
Imports mimevel.common.Extensions
Imports mimevel.einvoice

Public Class clPlan
    Inherits clRowObjectsBase
    Implements mdColumnStyle.ICheckableRow

    ''' <summary>
    ''' Cached table ID: set by the constructors that take a row or an identifier, and read lazily
    ''' from Row when the parameterless constructor was used.
    ''' </summary>
    Private mstrTableID As String

    Public Overrides ReadOnly Property TableID As String
        Get
            ' Fills the cache on first access when it is still empty, then throws MimevelException
            ' if no table ID can be found. Callers such as GetParent therefore never switch on an
            ' empty ID.
            If String.IsNullOrEmpty(mstrTableID) AndAlso Row IsNot Nothing Then mstrTableID = Row.Table.TableID
            If String.IsNullOrEmpty(mstrTableID) Then Throw New MimevelException("clPlan Error")
            Return mstrTableID
        End Get
    End Property

    ''' <summary>
    ''' Member order gives Risikomanagement to Controlling the values 0 to 3, the same numbers
    ''' GenerateTimeseriesFromTemplates writes to I0801 for the matching "Zeitreihen_" tokens. Its
    ''' values 4 and 5 have no member here.
    ''' </summary>
    Public Enum enModuleType
        Risikomanagement
        Meldewesen
        Beteiligungsmanagement
        Controlling
    End Enum

    ''' <summary>
    ''' Leaves mstrTableID empty, so TableID later takes the value from Row.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
        mstrTableID = oRow.TableID
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
        mstrTableID = oRI.TableID
    End Sub

    ''' <summary>
    ''' Plain in-memory flag for ICheckableRow, with no field ID attached.
    ''' </summary>
    Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked

    ''' <summary>
    ''' FieldIDs pairs a P-prefixed and an I-prefixed field, matching the "P0" and "I0" row kinds
    ''' the shared methods branch on. Properties with a single FieldID name only one of them.
    ''' </summary>
    <FieldIDs("P0800", "I0800")>
    Public Property Name As String

    <FieldID("P0621")>
    Public Property Product As String

    <FieldIDs("P0802", "I0803")>
    Public Property Intervall As clCalcTerms.enCalcTermTypes?

    <FieldIDs("P0803", "I0804")>
    Public Property Perioden As Integer?

    <FieldIDs("P0804", "I0805")>
    Public Property Anlass As String

    <FieldIDs("P0807", "I0808")>
    Public Property Anlass2 As String

    <FieldIDs("P0805", "I0806")>
    Public Property Anlaesse As String

    <FieldID("P06Q2")>
    Public Property MeldungsTyp As String

    ''' <summary>
    ''' Cache that GetParent fills on its first call.
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Private Property Parent As clRowData

    ''' <summary>
    ''' Collects Anlass, Anlass2 and every piece of Anlaesse split on CR, LF or tab, then removes
    ''' repeats. With Anlass "Q", Anlass2 "Q" and Anlaesse "Q" CRLF "M", the result holds "Q" and
    ''' "M" once each.
    ''' </summary>
    Public ReadOnly Property PossibleReasons As String()

        Get
            Dim lst As New List(Of String)
            If Not String.IsNullOrEmpty(Anlass) Then lst.Add(Anlass)
            If Not String.IsNullOrEmpty(Anlass2) Then lst.Add(Anlass2)
            ' RemoveEmptyEntries drops the empty piece that a CRLF pair would leave between its
            ' two characters.
            lst.AddRange(MakeText(Anlaesse).Split({vbCr, vbLf, vbTab}, StringSplitOptions.RemoveEmptyEntries))
            Return Distinct(lst).ToArray
        End Get

    End Property

    ''' <summary>
    ''' Walks calendar terms from the earliest to the latest date found by GetDataBoundaries, using
    ''' Intervall or yearly when it is unset. Each key is a term label and each value is that term's
    ''' first date. The loop body runs at least once and stops only after a term ends past dEnd, so
    ''' the term containing dEnd is included.
    ''' </summary>
    Public ReadOnly Property PossibleDates As Dictionary(Of String, Date)

        Get
            Dim dStart As Date = GetDataBoundaries(True)
            Dim dEnd As Date = GetDataBoundaries(False)

            Dim dict As New Dictionary(Of String, Date)
            With New clCalcTerms(If(Intervall, clCalcTerms.enCalcTermTypes.enYearly), dStart)
                Do
                    ' Assigns through the indexer instead of calling Add, so a repeated term label
                    ' overwrites its entry rather than throwing.
                    dict(.Term) = .FirstDate
                    .ShiftTerm(1)
                Loop Until .LastDate > dEnd
            End With
            Return dict
        End Get

    End Property

    <FieldIDs("P0809", "I0810")>
    Public Property Ebene As Integer?

    <FieldID("I0801")>
    Public Property Type As Integer?

    Public Shared Function GetDefaultProduct(DataBlock As clDataBlock) As String

        ' Takes the first value of field 21999 through GetDom and turns it into text with
        ' MakeText.
        Return MakeText(DataBlock.GetDom("21999", enDOMFunction.DOMFirst))

    End Function

    ''' <summary>
    ''' Builds a clPlanSim for this row from Intervall (passed for both interval arguments), the
    ''' start date, Perioden (12 when unset) and the two reasons. Every part imports, then the
    ''' simulation recalculates. When bSave is set, parts whose CanSave is true are written in one
    ''' bulk save.
    ''' </summary>
    Public Sub ImportFromSource(bSave As Boolean, Optional dStart As Date? = Nothing, Optional dEnd As Date? = Nothing,
                                Optional oErrors As clMassError(Of clPlanPoint) = Nothing)
        If Not dStart.HasValue Then dStart = Date.Today

        Dim oSim As New clPlanSim(DataBlock, Nothing, Identifier, Intervall, Intervall, dStart, If(Perioden, 12), {Anlass, Anlass2})
        For Each item In oSim.Parts
            item.ImportFromSource(If(dStart = Date.Today, Nothing, dStart), dEnd, oErrors)
        Next
        ' Recalculation errors are collected apart from oErrors and shown in a dialog at once.
        ' Import errors go back to the caller through oErrors.
        Dim oRecalcErrors As New clMassError(Of clPlanPoint)
        oSim.Recalc(Nothing, Nothing, oRecalcErrors)
        If oRecalcErrors.HasErrors Then
            oRecalcErrors.ShowDialog(GetRunningMainForm, _T("Fehler beim Laden der Daten"))
        End If
        If bSave Then
            Using mdTracer.TraceTimed("clPlan.RequeryAndSave")
                ' One bulk object for all parts, so the rows reach the database in a single Save
                ' call after the loop.
                Dim oBulk As New clRowObjectsBulk
                For Each item In oSim.Parts
                    If item.CanSave Then
                        item.SaveBulk(oBulk)
                    End If
                Next
                oBulk.Save(DataBlock)
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Resolves a structure query for the plan row, from P0801 for "P0" rows and from I0811 for all
    ''' others. It runs that query with the parameters ID, Owner and KeyStart, and adds each
    ''' returned row as a new child row. Each row saved this way also gets a relation row linking it
    ''' to rdPlan.
    ''' </summary>
    Public Shared Sub PostenAktualisieren(DataBlock As clDataBlock, rdPlan As clRowData, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), Optional oProgress As clProgressCallback = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)

        Dim strTableStruct As String = ""
        If rdPlan.TableID = "P0" Then
            strTableStruct = rdPlan.FieldData("P0801").ValueString.Trim
            ' A value of exactly 9 characters without "SELECT" is treated as the key of another
            ' row, and its P0801 text is fetched through GetDom and decoded. For example,
            ' "ABC000001" is looked up, while text containing SELECT is used as the query itself.
            If strTableStruct.Length = 9 AndAlso Not strTableStruct.ContainsCI("SELECT") Then
                strTableStruct = Decode(MakeText(clDataEngine.GetDom(DataBlock, "P0801", enDOMFunction.DOMFirst, "P0000," & strTableStruct)))
            End If
            ' An empty structure ends the method before anything is queried or saved.
            If String.IsNullOrEmpty(strTableStruct) Then Exit Sub
        Else
            strTableStruct = rdPlan.FieldData("I0811").ValueString.Trim
            If strTableStruct.Length = 9 AndAlso Not strTableStruct.ContainsCI("SELECT") Then
                strTableStruct = Decode(MakeText(clDataEngine.GetDom(DataBlock, "I0811", enDOMFunction.DOMFirst, "I0000," & strTableStruct)))
            End If
            If String.IsNullOrEmpty(strTableStruct) Then Exit Sub
        End If
        ' The owner passed to the query is field P0621 for "P0" rows and the row owner otherwise.
        ' A period number from I0801 is read only for non-"P0" rows.
        Dim strOwner As String = If(rdPlan.TableID = "P0", rdPlan.FieldData("P0621").ValueString, rdPlan.Owner)
        Dim nPeriod As Integer? = If(rdPlan.TableID = "P0", Nothing, rdPlan.FieldData("I0801").ValueInteger)

        ' KeyStart takes the counter value of table "P1" for "P0" plans and of "I2" for all
        ' others.
        Dim oList As List(Of clRowData) = clDataEngine.GetRowDataList(DataBlock, strTableStruct, New DbParameter() {DBLayer.NewParameter("ID", rdPlan.Key), DBLayer.NewParameter("Owner", strOwner), DBLayer.NewParameter("KeyStart", DataBlock.DataEngine.CounterValue(DataBlock, If(rdPlan.TableID = "P0", "P1", "I2")))})
        Dim oBulk As New clRowObjectsBulk
        For Each row As clRowData In oList
            ' Every returned row is marked for adding, whatever state the query produced.
            row.Status = clRowData.enRowStatus.enPreparedForAdding
            If row.TableID = "P1" Then
                ' An empty P1802 (or I2813 on the other branch) is filled with the next account
                ' type from GetNextAcctType, starting at the CounterStartPlanType setting.
                If IsEmpty(row.FieldData("P1802").ValueString) Then
                    row.SetFieldData("P1802", clPlanPart.GetNextAcctType(DataBlock, Settings.DBProps.CounterStartPlanType.Value, "P1", strOwner, nPeriod), False)
                End If
            Else
                If IsEmpty(row.FieldData("I2813").ValueString) Then
                    row.SetFieldData("I2813", clPlanPart.GetNextAcctType(DataBlock, Settings.DBProps.CounterStartPlanType.Value, "I2", strOwner, nPeriod), False)
                End If
            End If
            Dim bSaved As Boolean = False
            ' Rows without a key get a fresh counter key and are always saved. Rows with a key are
            ' saved only when no row with that identifier exists yet, so running the query again
            ' does not add duplicates.
            If IsEmpty(row.Key) Then
                row.Key = DataBlock.DataEngine.CounterValue(DataBlock, If(rdPlan.TableID = "P0", "P1", "I2"))
                row.SaveBulk(oBulk)
                bSaved = True
            Else
                Dim qry As New clSQLQueryNew(If(rdPlan.TableID = "P0", xtbl.PP.Table, xtbl.TI.Table), enSqlFlags.None)
                qry.Where.AddSimplePart(row.Identifier)
                If qry.GetFirstRowData(DataBlock) Is Nothing Then
                    row.SaveBulk(oBulk)
                    bSaved = True
                End If
            End If
            ' Relation rows are created only for rows saved in this run. "P0" plans get a PN row
            ' holding the child key, the child owner and the plan key. Other plans get one through
            ' clTimeSeriesStructure.CreateRelation.
            If bSaved Then
                If rdPlan.TableID = "P0" Then
                    Dim rdPlanToReferenceCalcTermIdRelation As New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, "P2"), xtbl.PN.Table))
                    rdPlanToReferenceCalcTermIdRelation.SetFieldData("P26P1", row.Key, False)
                    rdPlanToReferenceCalcTermIdRelation.SetFieldData("P27P1", row.Owner, False)
                    rdPlanToReferenceCalcTermIdRelation.SetFieldData("P26P0", rdPlan.Key, False)
                    rdPlanToReferenceCalcTermIdRelation.Status = clRowData.enRowStatus.enPreparedForAdding
                    rdPlanToReferenceCalcTermIdRelation.SaveBulk(oBulk)
                Else
                    Dim tsStruct As clTimeSeriesStructure = clTimeSeriesStructure.CreateRelation(DataBlock, rdPlan, row)
                    tsStruct.SaveBulk(oBulk)
                End If
            End If
        Next
        ' Nothing is written until this single bulk save after the loop.
        oBulk.Save(DataBlock)
    End Sub

    ''' <summary>
    ''' Processes each TE row whose I0807 is True. For each one, it imports the timeseries
    ''' referenced by its "Referenz" items over a widening date window. It then imports the row
    ''' itself with its own window widened by one month on each side. Progress can cancel the run
    ''' between steps.
    ''' </summary>
    Public Shared Function RefreshTimeseries(oDatablock As clDataBlock, Optional oProgress As clProgressCallback = Nothing) As clMassError(Of clPlanPart)
        Dim oQry As New clSQLQueryNew(xtbl.TE.Table, enSqlFlags.None)
        oQry.Where.AddSimplePart("I0807", True)
        Dim oErrors As New clMassError(Of clPlanPart)
        Dim dStart, dEnd As Date?
        Dim i As Integer = 0
        Dim oErrors2 As New clMassError(Of clPlanPoint)

        ' The row factory ignores the db argument it is given and uses oDatablock.
        For Each oCalcTerm As clPlan In oQry.GetRows(Of clPlan)(oDatablock, Function(db, rd) New clPlan(oDatablock, rd))
            dStart = oCalcTerm.GetDataBoundaries(True)
            dEnd = oCalcTerm.GetDataBoundaries(False)
            i += 1
            ' The message shows the running count i against ProgressMax, which the caller is
            ' expected to have set to the number of rows.
            If oProgress IsNot Nothing Then oProgress.Message = _TF("aktualisiere Zeitreihe {0} ({1}) {2} von {3}", oCalcTerm.Name, oCalcTerm.Owner, i, oProgress.ProgressMax)
            Dim oTSItemQry As New clSQLQueryNew(xtbl.TI.Table, enSqlFlags.None)
            oTSItemQry.From.AddTable(xtbl.TU.Table, JOIN_TYPE.INNER_JOIN)
            oTSItemQry.From.AddTable(xtbl.TE.Table, JOIN_TYPE.INNER_JOIN)
            oTSItemQry.Fields.AddRange(xtbl.TI.Table.Fields)
            ' Limits the items to this row's key with I2806 equal to "Referenz".
            oTSItemQry.Where.AddSimplePart("I0000", oCalcTerm.Key, enClause_Operator.Clause_Equals)
            oTSItemQry.Where.AddSimplePart("I2806", "Referenz", enClause_Operator.Clause_Equals)
            For Each oPlanPart As clPlanPart In oTSItemQry.GetRows(Of clPlanPart)(oDatablock, Function(db, rd) New clPlanPart(db, rd))
                For Each oRelPlanPart As clPlanPart In oPlanPart.GetReferences(oDatablock, oErrors)
                    For Each oTSStructure As clTimeSeriesStructure In oRelPlanPart.GetTimeseriesStructureList()
                        Dim oTimeseries As clPlan = oTSStructure.GetTimeseries
                        ' dStart and dEnd only ever widen, and they carry over between referenced
                        ' timeseries. Each later import therefore gets a window covering this
                        ' row's range and every reference seen before it.
                        If dStart > oTimeseries.GetDataBoundaries(True) Then dStart = oTimeseries.GetDataBoundaries(True)
                        If dEnd < oTimeseries.GetDataBoundaries(False) Then dEnd = oTimeseries.GetDataBoundaries(False)
                        If oTimeseries IsNot Nothing Then
                            'importing the TimeseriesItems from the Source
                            oTimeseries.ImportFromSource(True, dStart, dEnd, oErrors2)
                        End If
                        ' Cancellation is checked after each structure, each reference, each item
                        ' and each row. An early return finishes and disposes oProgress and
                        ' returns oErrors without the import errors, which are merged only at the
                        ' end.
                        If oProgress?.UserTerminated Then
                            oProgress.Done(True)
                            oProgress.Dispose()
                            Return oErrors
                        End If
                    Next
                    If oProgress?.UserTerminated Then
                        oProgress.Done(True)
                        oProgress.Dispose()
                        Return oErrors
                    End If
                Next
                If oProgress?.UserTerminated Then
                    oProgress.Done(True)
                    oProgress.Dispose()
                    Return oErrors
                End If
            Next
            If dStart.Value = Nothing OrElse dStart.Value.Year < 1900 Then
                dStart = Nothing
            Else
                dStart = dStart.Value.AddMonths(-1)
            End If
            If dEnd.Value = Nothing OrElse dEnd.Value.Year < 1900 Then
                dEnd = Nothing
            Else
                dEnd = dEnd.Value.AddMonths(1)
            End If
            oCalcTerm.ImportFromSource(True, dStart, dEnd, oErrors2)
            If oProgress IsNot Nothing Then oProgress.IncrementQuick(1)
            If oProgress?.UserTerminated Then
                oProgress.Done(True)
                oProgress.Dispose()
                Return oErrors
            End If
        Next

        ' oProgress is finished and disposed here as well, so the caller must not use it after
        ' this method returns.
        If oProgress IsNot Nothing Then oProgress.Done(True)
        If oProgress IsNot Nothing Then oProgress.Dispose()
        ' Import errors collected per point are copied into the returned per-part collection so
        ' the caller sees one list.
        If oErrors2.HasErrors Then oErrors.ErrorMessages.AddRange(oErrors2.ErrorMessages)
        Return oErrors
    End Function

    ''' <summary>
    ''' Returns the minimum (bGetStart True) or maximum of I3802 across TE joined with TU, TI and
    ''' TD. The query is limited to this row's key and owner and reads with WithNoLock.
    ''' PossibleDates and RefreshTimeseries use it for their date ranges.
    ''' </summary>
    Public Function GetDataBoundaries(bGetStart As Boolean) As Date
        Dim oSql As New clSQLQueryNew(xtbl.TE.Table, enSqlFlags.None)
        If bGetStart Then
            oSql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("I3802", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMin))
        Else
            oSql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("I3802", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax))
        End If
        ' Replaces the None flag from the constructor, so this query alone reads without locks.
        oSql.SqlFlags = enSqlFlags.WithNoLock
        oSql.From.AddTable(xtbl.TU.Table, JOIN_TYPE.INNER_JOIN)
        oSql.From.AddTable(xtbl.TI.Table, JOIN_TYPE.INNER_JOIN)
        oSql.From.AddTable(xtbl.TD.Table, JOIN_TYPE.INNER_JOIN)
        oSql.Where.AddSimplePart("I0000", Key)
        oSql.Where.AddSimplePart("I0999", Owner)
        Return DataBlock.GetDataEngine.GetDateFromQuery(oSql)
    End Function

#Region "Import Data"

    ''' <summary>
    ''' Asks for an xlsx file under the export path's "Pläne" folder and asks whether existing items
    ''' should be overwritten. It then upserts one TI item row per spreadsheet row, plus a TU link
    ''' row between the item and vb's I0000/I0999 row.
    ''' </summary>
    Public Shared Sub ImportDataPosten(oDataBlock As clDataBlock, vb As clVBA, Optional bOverwriteItems As Boolean = False, Optional oFile As clFile = Nothing)
        Dim strStartPath As String
        strStartPath = FixPath(Settings.DBProps.ExportPath.FixedPathValue & "Pläne\")

        Dim oCSVImport As New clCSVImport
        Dim bFileIsOpen As Boolean = New clCommonDialog().VBGetOpenFileName(strStartPath,, True,,,, "Excel (*.xlsx)|*.xlsx", 1, System.IO.Path.GetDirectoryName(strStartPath))
        If bFileIsOpen Then
            ' ShowInfo returns 1000 for the first button, "Ja", matching how the other ShowInfo
            ' calls in this class map 1000, 2000 and so on to their buttons in order.
            Dim bOverwriteInfo As Boolean = (ShowInfo(Nothing, _T("Posten aktualisieren"), _T("Wollen Sie die Posten aktualisieren?" & vbCrLf & "Vorhandene Posten werden dabei überschrieben."), Nothing, Nothing, {_T("Ja"), _T("Nein")}) = 1000)
            ' A given oFile supplies path, bytes and file type. Without one, only the file name is
            ' set, taken from the start path.
            If oFile Is Nothing Then
                oCSVImport.FileName = strStartPath
            Else
                oCSVImport.FileName = FixPath(oFile.File)
                oCSVImport.ByteData = clArchiveStorage.ReadAllBytes(oFile.File)
                oCSVImport.ByteDataFileType = oFile.FileType
            End If
            'nur damit der Importer das gezuppte file erkennt...
            oCSVImport.Parse(oDataBlock)
            ' The first parse is used only to inspect the header. If column 1 of row 0 reads
            ' "TU_Sort", CellOffsetRow is set to 1 and the file is parsed again so the data starts
            ' one row lower.
            Dim rows = oCSVImport.Recordset.Rows
            If rows(0).ItemArray(1) IsNot Nothing AndAlso rows(0).ItemArray(1).ToString = "TU_Sort" Then
                oCSVImport.CellOffsetRow = 1
            End If

            oCSVImport.Parse(oDataBlock)
            rows = oCSVImport.Recordset.Rows
            Try

                Using oPB As New clProgressCallback(rows.Count)
                    oPB.ShowDialog()
                    For Each row As DataRow In rows
                        ' An existing key from the I2000 column is reused only when the user chose
                        ' "Ja" and the cell is not empty. Otherwise a new TI counter key is drawn,
                        ' so answering "Nein" always creates new items.
                        Dim strKey As String = If(bOverwriteInfo AndAlso IsNotEmpty(MakeText(row(oDataBlock("I2000").Field.RealFieldName))), CStr(row(oDataBlock("I2000").Field.RealFieldName)), vb.CounterValue(xtbl.TI.Table.TableID))
                        Dim rd As clRowData = oDataBlock.QueryRow(New clRowIdentifier(strKey, vb.FieldValue("I0999"), xtbl.TI.Table.TableID))
                        rd.SetFieldData("I2800", row(FieldMap("I2800").RealFieldName), False)
                        rd.SetFieldData("I2808", row(FieldMap("I2808").RealFieldName), False)
                        rd.SetFieldData("I2813", row(FieldMap("I2813").RealFieldName), False)
                        rd.SetFieldData("I2804", row(FieldMap("I2804").RealFieldName), False)
                        ' I2805 passes through MakeBool; the other columns are copied as they
                        ' come.
                        rd.SetFieldData("I2805", MakeBool(row(FieldMap("I2805").RealFieldName)), False)
                        rd.SetFieldData("I2803", row(FieldMap("I2803").RealFieldName), False)
                        rd.SetFieldData("I2806", row(FieldMap("I2806").RealFieldName), False)
                        rd.SetFieldData("I2807", row(FieldMap("I2807").RealFieldName), False)
                        rd.SetFieldData("I2802", row(FieldMap("I2802").RealFieldName), False)
                        rd.SetFieldData("I26I2", row(FieldMap("I26I2").RealFieldName), False)

                        ' Each item is saved at once rather than in bulk, so rows processed before
                        ' an exception stay saved.
                        rd.Save(oDataBlock)

                        ' Looks up the TU link between vb's row and this item, so an existing link
                        ' is updated instead of duplicated.
                        Dim qryII As New clSQLQueryNew(xtbl.TU.Table, enSqlFlags.None)
                        qryII.Where.AddSimplePart("I16I0", vb.FieldValue("I0000"))
                        qryII.Where.AddSimplePart("I17I0", vb.FieldValue("I0999"))
                        qryII.Where.AddSimplePart("I16I2", strKey)
                        qryII.Where.AddSimplePart("I17I2", vb.FieldValue("I0999"))
                        Dim rdII As clRowData = qryII.GetFirstRowData(oDataBlock)

                        If rdII Is Nothing Then
                            rdII = New clRowData(New clRowIdentifier(vb.CounterValue(xtbl.TU.Table.TableID), xtbl.TU.Table))
                            rdII.SetFieldData("I16I0", vb.FieldValue("I0000"), False)
                            rdII.SetFieldData("I17I0", vb.FieldValue("I0999"), False)
                            rdII.SetFieldData("I16I2", strKey, False)
                            rdII.SetFieldData("I17I2", vb.FieldValue("I0999"), False)
                            rdII.SetFieldData("I1800", row(oDataBlock("I1800").Field.RealFieldName), False)
                            rdII.Status = clRowData.enRowStatus.enPreparedForAdding
                        End If

                        ' When the sheet has an I1800 column, its value overwrites I1800 on both
                        ' new and existing links.
                        If row.Table.Columns.Contains(FieldMap("I1800").RealFieldName) Then rdII.SetFieldData("I1800", row(FieldMap("I1800").RealFieldName), False)
                        rdII.Save(oDataBlock)

                        oPB.Increment(1, _T("Daten verarbeiten"))
                    Next
                End Using

                ShowInfo(_T("Posten importieren"), _T("Import/Aktualisierung abgeschlossen."))

            Catch argEx As ArgumentException
                ShowError(argEx)
            End Try
        End If

    End Sub

#End Region

#Region "Vorlage anlegen"

    ''' <summary>
    ''' Pairs each selected mandator row with each selected template row. The template token in
    ''' 90697 picks intType: type 1 builds or updates a PL plan row per product, and every other
    ''' type builds or updates a TE row per mandator. Rows go into oBulk and the two lists but are
    ''' not saved here.
    ''' </summary>
    Public Shared Sub GenerateTimeseriesFromTemplates(oDataBlock As clDataBlock, dtMandators As DataTable, dtTemplates As DataTable, ByRef oBulk As clRowObjectsBulk, ByRef lstTimeseries As List(Of clRowData), ByRef lstPlan As List(Of clRowData), bCheckAuto As Boolean, strComment As String, strInterval As String, strReason As String)
        Dim oParent As clRowData
        Dim strPlanName As String
        Dim strToken As String
        Dim intType As Integer
        Dim strStruktur As String
        Dim rdPlan As clRowData


        For Each row As DataRow In dtMandators.Rows
            If MakeBool(row("Auswahl")) Then
                For Each row2 As DataRow In dtTemplates.Rows
                    If MakeBool(row2("Auswahl")) Then
                        ' The template row is read from table RE using the key and owner columns
                        ' 90000 and 90999.
                        oParent = oDataBlock.QueryRow(New clRowIdentifier(MakeText(row2.Item(oDataBlock.FieldMap("90000").RealFieldName)), MakeText(row2.Item(oDataBlock.FieldMap("90999").RealFieldName)), xtbl.RE.Table))
                        strToken = MakeText(row2.Item(oDataBlock.FieldMap("90697").RealFieldName))

                        ' Starts at 3. An unknown token shows an error but keeps 3, so that
                        ' template is still processed on the TE branch.
                        intType = 3

                        Select Case strToken
                            Case "Zeitreihen_Risikomanagement"
                                intType = 0
                            Case "Zeitreihen_Meldewesen"
                                intType = 1
                            Case "Zeitreihen_Beteiligungsmanagement"
                                intType = 2
                            Case "Zeitreihen_Controlling"
                                intType = 3
                            Case "Zeitreihen_Buchhaltung"
                                intType = 4
                            Case "Zeitreihen_Drittparteien"
                                intType = 5
                            Case Else
                                ShowError(_TF("Gruppe {0} nicht vorhanden.", strToken))
                        End Select

                        If intType = 1 Then
                            Dim rdProduct As clRowData = oDataBlock.QueryRow(New clRowIdentifier(MakeText(row.Item(oDataBlock.FieldMap("21000").RealFieldName)), MakeText(row.Item(oDataBlock.FieldMap("21999").RealFieldName)), xtbl.PR.Table))
                            clPlanPart.GetNextAcctType(oDataBlock, Settings.DBProps.CounterStartPlanType.Value, "P1", rdProduct.Key)
                            strStruktur = oParent.FieldData("90003").ValueString
                            ' The plan name is the part of 90001 before its first underscore, a
                            ' space, and the product key. For example, "Meldung_X" with product
                            ' "F1" gives "Meldung F1".
                            strPlanName = oParent.FieldData("90001").ValueString.Split("_")(0) & " " & rdProduct.Key
                            Dim qryPL As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
                            qryPL.Where.AddSimplePart("P0621", rdProduct.Key)
                            qryPL.Where.AddSimplePart("P0800", strPlanName)
                            ' An existing PL row with the same P0621 and P0800 is reused;
                            ' otherwise a new row is prepared for that product.
                            If qryPL.GetFirstRowData(oDataBlock) Is Nothing Then
                                rdPlan = clRowData.GetRowForAddNew(oDataBlock, xtbl.PL.Table, rdProduct.Key)
                                rdPlan.SetFieldData("P0800", strPlanName, False)
                            Else
                                rdPlan = qryPL.GetFirstRowData(oDataBlock)
                            End If

                            rdPlan.SetFieldData("P0806", bCheckAuto, False)
                            rdPlan.SetFieldData("P0808", strComment, False)
                            rdPlan.SetFieldData("P0801", strStruktur, False)
                            rdPlan.SetFieldData("P0621", rdProduct.Key, False)
                            ' P06Q2 is chosen from the type of the running main form. Choosing
                            ' "Abbrechen", the last button, skips only this template with Continue
                            ' For, before the row reaches oBulk or lstPlan. Any other result
                            ' leaves P06Q2 unchanged.
                            If TypeOf GetRunningMainForm() Is frmFrameMeldungAIFMD Then
                                rdPlan.SetFieldData("P06Q2", "AIFMD", False)
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungBbkInvV Then
                                Select Case ShowInfo(_T("Vorlagen anlegen"), _TF("Für welchen Meldungstyp soll die Vorlage {0} angelegt werden?", strPlanName), Nothing, Nothing, {"InvV 10390", "InvV 10391", "Abbrechen"})
                                    Case 1000
                                        rdPlan.SetFieldData("P06Q2", "InvV 10390", False)
                                    Case 2000
                                        rdPlan.SetFieldData("P06Q2", "InvV 10391", False)
                                    Case 3000
                                        Continue For
                                End Select
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungBbkAWS Then
                                Select Case ShowInfo(_T("Vorlagen anlegen"), _TF("Für welchen Meldungstyp soll die Vorlage {0} angelegt werden?", strPlanName), Nothing, Nothing, {"K3", "K4", "Fehl K3", "Fehl K4", "Abbrechen"})
                                    Case 1000
                                        rdPlan.SetFieldData("P06Q2", "AWS_K3", False)
                                    Case 2000
                                        rdPlan.SetFieldData("P06Q2", "AWS_K4", False)
                                    Case 3000
                                        rdPlan.SetFieldData("P06Q2", "AWS_Fehl_K3", False)
                                    Case 4000
                                        rdPlan.SetFieldData("P06Q2", "AWS_Fehl_K4", False)
                                    Case 5000
                                        Continue For
                                End Select
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungBbkAUSWI Then
                                rdPlan.SetFieldData("P06Q2", "AUSWI", False)
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungBbkAWZEL Then
                                rdPlan.SetFieldData("P06Q2", "AWZEL", False)
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungCrs Then
                                rdPlan.SetFieldData("P06Q2", "CRS", False)
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungFATCA Then
                                rdPlan.SetFieldData("P06Q2", "FATCA", False)
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungDAC6 Then
                                rdPlan.SetFieldData("P06Q2", "DAC 6", False)
                            ElseIf TypeOf GetRunningMainForm() Is frmFrameMeldungFSAK Then
                                rdPlan.SetFieldData("P06Q2", "FSAK", False)
                            Else
                                ' An unrecognised form ends the whole method. Rows already added
                                ' to oBulk and the lists for earlier pairs stay there.
                                ShowError(_TF("Der Plan {0} konnte nicht angelegt werden. Bitte Vorlage im korrekten Meldewesen-Modul anlegen und sicherstellen, dass im Hintergrund keine weiteren dalmeRia-Module geöffnet sind", strPlanName))
                                Exit Sub
                            End If

                            rdPlan.SaveBulk(oBulk)
                            lstPlan.Add(rdPlan)
                        Else
                            ' Mandator rows are read from table MO using H0000 and H0999. An
                            ' existing TE row is matched by mandator owner and by 90001 as its
                            ' I0800.
                            Dim rdMandator As clRowData = oDataBlock.QueryRow(New clRowIdentifier(MakeText(row.Item(oDataBlock.FieldMap("H0000").RealFieldName)), MakeText(row.Item(oDataBlock.FieldMap("H0999").RealFieldName)), xtbl.MO.Table))
                            clPlanPart.GetNextAcctType(oDataBlock, Settings.DBProps.CounterStartPlanType.Value, "I2", rdMandator.Key, CInt(intType))
                            strStruktur = oParent.FieldData("90003").ValueString

                            Dim qryTE As New clSQLQueryNew(xtbl.TE.Table, enSqlFlags.None)
                            qryTE.Where.AddSimplePart("I0999", rdMandator.Key)
                            qryTE.Where.AddSimplePart("I0800", oParent.FieldData("90001").ValueString)
                            If qryTE.GetFirstRowData(oDataBlock) Is Nothing Then
                                rdPlan = clRowData.GetRowForAddNew(oDataBlock, xtbl.TE.Table, rdMandator.Key)
                                rdPlan.SetFieldData("I0800", oParent.FieldData("90001").ValueString, False)
                            Else
                                rdPlan = qryTE.GetFirstRowData(oDataBlock)
                            End If

                            ' Interval, reason, auto flag and comment come from the arguments. The
                            ' period count is fixed at 12, and I0801 stores intType.
                            rdPlan.SetFieldData("I0803", strInterval, False)
                            rdPlan.SetFieldData("I0805", strReason, False)
                            rdPlan.SetFieldData("I0807", bCheckAuto, False)
                            rdPlan.SetFieldData("I0812", strComment, False)

                            rdPlan.SetFieldData("I0801", intType, False)
                            rdPlan.SetFieldData("I0811", strStruktur, False)
                            rdPlan.SetFieldData("I0804", 12, False)
                            rdPlan.SaveBulk(oBulk)

                            lstTimeseries.Add(rdPlan)
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new rights dictionary for each row and calls PostenAktualisieren for "I0" and "P0"
    ''' rows only; rows with any other table ID are passed over.
    ''' </summary>
    Public Shared Sub UpdateTimeseriesList(oDataBlock As clDataBlock, lstTimeseries As List(Of clRowData))
        For Each item In lstTimeseries
            Dim dctRights As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
            If item.TableID = "I0" Then
                dctRights.Add(xtbl.TU.Table, New clImport.clImportRights(True, False))
                dctRights.Add(xtbl.TI.Table, New clImport.clImportRights(True, False))
                PostenAktualisieren(oDataBlock, item, dctRights, Nothing, Nothing)
            ElseIf item.TableID = "P0" Then
                dctRights.Add(xtbl.PN.Table, New clImport.clImportRights(True, False))
                dctRights.Add(xtbl.PP.Table, New clImport.clImportRights(True, False))
                dctRights.Add(xtbl.BT.Table, New clImport.clImportRights(True, False))
                PostenAktualisieren(oDataBlock, item, dctRights, Nothing, Nothing)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Loads the parent once and caches it. "P0" rows use the row of table "21" keyed by Product as
    ''' both key and owner, and "I0" rows use the MO row for Owner. Other table IDs return Nothing,
    ''' and a later change to Product is not reflected after the first call.
    ''' </summary>
    Public Function GetParent() As clRowData
        If Parent Is Nothing Then
            Select Case TableID
                Case "P0"
                    Parent = DataBlock.QueryRow(New clRowIdentifier(Product, Product, "21"))
                Case "I0"
                    Parent = DataBlock.QueryRow(New clRowIdentifier(Owner, xtbl.MO.Table))
            End Select
        End If
        Return Parent
    End Function

    ''' <summary>
    ''' Reads the product key from field 21000 of each row and adds plan rows through
    ''' clReporting.AddNewPlanRow. "InvV" adds two types, "AWS" adds four, and any other token adds
    ''' strMeldungsTyp alone. nCount is passed through to every call, and oProgress must not be
    ''' Nothing because Increment is called on it directly.
    ''' </summary>
    Public Shared Sub AddMissingReportingDefinitions(oDataBlock As clDataBlock,
                    lstRows As List(Of clRowData), strToken As String, strMeldungsTyp As String, oProgress As clProgressCallback,
            Optional ByRef nCount As Integer = 0)
        For Each item In lstRows
            Dim oFD As clRowData.clFieldData
            oFD = item.FieldData("21000")
            Dim strProduct As String = oFD.ValueString
            Select Case strToken
                Case "InvV"
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, "InvV_10390", nCount)
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, "InvV_10391", nCount)
                Case "AWS"
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, "AWS_K3", nCount)
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, "AWS_K4", nCount)
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, "AWS_Fehl_K3", nCount)
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, "AWS_Fehl_K4", nCount)
                Case Else
                    clReporting.AddNewPlanRow(oDataBlock, strProduct, strMeldungsTyp, nCount)
            End Select
            oProgress.Increment(1)
        Next
    End Sub

End Class
