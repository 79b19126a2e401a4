' Binds table I0 to a row object and adds queries, copy and import routines around it. GetItems
' joins three tables, filters them by this row's identifier and wraps each result row as a
' clPlanPart. CopyTimeseries copies a fixed set of fields from one row to another. When the
' source's I0811 value is empty, it also clones account rows under the target owner, creates
' relations for the directly linked ones, and then rewrites old account keys to new ones before
' saving. ImportThresholds parses a CSV or stored file and passes it to the generic importer, with
' write rights on one table only.
Imports garveLin.mdFieldmap
Imports eAgentur.mdPublicEnums
Imports eAgentur.mdTools
Partial Public Class clTimeSeries
    Inherits clRowObjectsBase

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Wraps a row that is already loaded, bound to the given data block.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub


    ''' <summary>
    ''' Builds the object from a row identifier, and the base constructor locates the row.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub


    ''' <summary>
    ''' The FieldID attributes below use the same I0 prefix as this table identifier.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return “I0”
        End Get

    End Property

    Public Function GetItems() As List(Of clPlanPart)
        ' Starts at the xtbl.TE table and inner-joins the two other tables, with no explicit join
        ' condition given here.
        Dim oQry As New clSQLQueryNew(xtbl.TE.Table, enSqlFlags.None)
        oQry.From.AddTable(xtbl.TU.Table, JOIN_TYPE.INNER_JOIN)
        oQry.From.AddTable(xtbl.TI.Table, JOIN_TYPE.INNER_JOIN)

        ' Filters on this row's own identifier and selects only the xtbl.TI fields, which are what
        ' each clPlanPart is built from.
        oQry.Where.AddSimplePart(Identifier)
        oQry.Fields.AddRange(xtbl.TI.Table.Fields)
        ' Each result row becomes a new clPlanPart on the same data block, and an empty result
        ' gives an empty list.
        Return oQry.GetRowDataList(DataBlock).Select(Function(oRow) New clPlanPart(DataBlock, oRow)).ToList
    End Function


    ''' <summary>
    ''' Kopiert Zeitreihenwerte von einem TimeSeries zu einem anderen
    ''' </summary>
    ''' <param name=”DataBlock”></param>
    ''' <param name=”oCopyFrom”>Quelle</param>
    ''' <param name=”oCopyTo”>Ziel</param>
    ''' <param name=”bCheckNewAccounts”>True: Nur neue Konten übertragen</param>
    Public Shared Sub CopyTimeseries(DataBlock As clDataBlock, oCopyFrom As clRowData, oCopyTo As clRowData, bCheckNewAccounts As Boolean)
        ' Copies ten fields one by one, each read with the typed nullable accessor for its kind.
        ' The Name field I0800 is not among them.
        oCopyTo.SetFieldData(FieldMap!I0801, oCopyFrom.FieldData(FieldMap!I0801).ValueIntegerNullable)
        oCopyTo.SetFieldData(FieldMap!I0803, oCopyFrom.FieldData(FieldMap!I0803).ValueIntegerNullable)
        oCopyTo.SetFieldData(FieldMap!I0805, oCopyFrom.FieldData(FieldMap!I0805).ValueStringNullable)
        oCopyTo.SetFieldData(FieldMap!I0808, oCopyFrom.FieldData(FieldMap!I0808).ValueStringNullable)
        oCopyTo.SetFieldData(FieldMap!I0812, oCopyFrom.FieldData(FieldMap!I0812).ValueStringNullable)
        oCopyTo.SetFieldData(FieldMap!I0806, oCopyFrom.FieldData(FieldMap!I0806).ValueStringNullable)
        oCopyTo.SetFieldData(FieldMap!I0811, oCopyFrom.FieldData(FieldMap!I0811).ValueStringNullable)
        oCopyTo.SetFieldData(FieldMap!I0807, oCopyFrom.FieldData(FieldMap!I0807).ValueBooleanNullable)
        oCopyTo.SetFieldData(FieldMap!I0804, oCopyFrom.FieldData(FieldMap!I0804).ValueIntegerNullable)
        oCopyTo.SetFieldData(FieldMap!I0810, oCopyFrom.FieldData(FieldMap!I0810).ValueIntegerNullable)

        'cheat search
        If IsEmpty(oCopyFrom.FieldData(FieldMap!I0811).ValueString) Then
            ' Accounts are copied only when the source's I0811 value is empty. Otherwise just the
            ' fields above reach the target.
            Dim qCheatSearchAccounts As New clSQLQueryNew(xtbl.TU.Table, enSqlFlags.None)
            qCheatSearchAccounts.From.AddTable(xtbl.TI.Table, JOIN_TYPE.INNER_JOIN)
            ' Selects accounts whose I16I0 equals the source key and whose I17I0 equals the source
            ' owner, sorted by I1800, so new type numbers are handed out in that order.
            qCheatSearchAccounts.Where.AddSimplePart(FieldMap!I16I0, oCopyFrom.Key)
            qCheatSearchAccounts.Where.AddSimplePart(FieldMap!I17I0, oCopyFrom.Owner)
            qCheatSearchAccounts.Sort.Add("I1800")

            Dim aNewAccounts As New List(Of clRowData)
            Dim dOldNewMapAcct As New Dictionary(Of String, String)
            ' The seed for new type numbers is fetched once, for the source owner and its I0801
            ' value. It advances only when bCheckNewAccounts is set.
            Dim nNewAcctType As Integer = clPlanPart.GetNextAcctType(DataBlock, Settings.DBProps.CounterStartPlanType.Value, xtbl.TI.TableID, oCopyFrom.Owner, oCopyFrom.FieldData(FieldMap!I0801).ValueIntegerNullable)
            'copy existing accounts
            Dim oFilterDuplicate As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            ' First pass: each linked account is cloned with a fresh counter key and moved to the
            ' target owner. Its relation to the target is saved at once, while the account row
            ' itself is saved later in the formula pass.
            For Each oAcct As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(qCheatSearchAccounts.GetSQL).Rows
                Dim oCopyFromAcct As New clRowData(xtbl.TI.Table, oAcct)
                Dim oCopyToAcct As clRowData = oCopyFromAcct.CloneForAddNew(xtbl.TI.Table.GetCounterValue(DataBlock))
                ' Builds one AND pair (I26I2 = old key, I2999 = old owner) per copied account, and
                ' oFilterDuplicate ORs these pairs for the second pass.
                Dim oSearchStatement1 As New clSQLQueryNew.clCondition(New clRowData.clFieldData(FieldMap!I26I2, oCopyFromAcct.Key), enClause_Operator.Clause_Equals)
                Dim oSearchStatement2 As New clSQLQueryNew.clCondition(New clRowData.clFieldData(FieldMap!I2999, oCopyFromAcct.Owner), enClause_Operator.Clause_Equals)
                oFilterDuplicate.Parts.Add(New clSQLQueryNew.clFilter(New ISQL() {oSearchStatement1, oSearchStatement2}))

                oCopyToAcct.Owner = oCopyTo.Owner
                If bCheckNewAccounts Then
                    ' Assigns consecutive numbers, so a seed of 5 with three accounts gives 5, 6
                    ' and 7.
                    oCopyToAcct.SetFieldData(FieldMap!I2813, nNewAcctType)
                    Inc(nNewAcctType)
                End If
                aNewAccounts.Add(oCopyToAcct)
                ' Maps each old key to its new key, and a key met twice keeps the last new key.
                dOldNewMapAcct(oCopyFromAcct.Key) = oCopyToAcct.Key
                'copy relation
                Dim oClRel As clTimeSeriesStructure = clTimeSeriesStructure.CreateRelation(DataBlock, oCopyTo, oCopyToAcct)
                oClRel.Save()
            Next

            ' not existing accounts
            Dim qAccountUsages As New clSQLQueryNew(xtbl.TU.Table, enSqlFlags.None)
            ' A correlated subquery counts the xtbl.TU rows whose I16I2 equals the outer account's
            ' I2000.
            qAccountUsages.Fields.Add(New clSQLQueryNew.clGroupFunctionField(FieldMap!I1000, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, “”))
            qAccountUsages.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap!I16I2.GetSQL & “ = ” & FieldMap!I2000.GetSQL))

            Dim qSelectAcct As New clSQLQueryNew(xtbl.TI.Table, enSqlFlags.None)
            ' Second pass: takes accounts that match any collected pair, have a non-empty I2812
            ' and have a usage count of zero. These are cloned to the target owner without a
            ' relation or a new type number.
            qSelectAcct.Where.Parts.Add(oFilterDuplicate)
            qSelectAcct.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(FieldMap!I2812))
            qSelectAcct.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(“(” & qAccountUsages.GetSQL & “)”, “0”, enClause_Operator.Clause_Equals))
            For Each oAcct As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(qSelectAcct.GetSQL).Rows
                Dim oCopyFromAcct As New clRowData(xtbl.TI.Table, oAcct)
                Dim oCopyToAcct As clRowData = oCopyFromAcct.CloneForAddNew(xtbl.TI.Table.GetCounterValue(DataBlock))

                oCopyToAcct.Owner = oCopyTo.Owner
                aNewAccounts.Add(oCopyToAcct)
                dOldNewMapAcct(oCopyFromAcct.Key) = oCopyToAcct.Key
            Next


            'replace keys in formula since in new planParts the accounts have different keys
            For Each oRow As clRowData In aNewAccounts
                ' Every new account, from both passes, has its formula and I26I2 reference
                ' rewritten through the key map and is then saved here.
                Dim strFormula As String = oRow.FieldData(FieldMap!I2802).ValueString
                Dim strSummationTable As String = oRow.FieldData(FieldMap!I26I2).ValueString
                For Each kvp As KeyValuePair(Of String, String) In dOldNewMapAcct
                    If strFormula.Contains(kvp.Key) Then strFormula = strFormula.Replace(kvp.Key, kvp.Value)
                    ' The summation reference must equal a key exactly, whereas the formula is
                    ' searched for the key as a substring.
                    If strSummationTable = kvp.Key Then strSummationTable = kvp.Value
                Next
                oRow.SetFieldData(FieldMap!I2802, strFormula)
                oRow.SetFieldData(FieldMap!I26I2, strSummationTable)
                oRow.Save(DataBlock)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reads either the stored file's bytes and file type or the file at strFileName, then lets
    ''' clImport assign the columns and import them.
    ''' </summary>
    Public Shared Sub ImportThresholds(DataBlock As clDataBlock, strFileName As String, oProgress As clProgressCallback, Optional oFile As clFile = Nothing)
        Dim oImportFormulas As New clCSVImport

        If oFile IsNot Nothing Then
            oImportFormulas.CellOffsetRow = 1
            oImportFormulas.ByteData = clArchiveStorage.ReadAllBytes(oFile.File)
            oImportFormulas.ByteDataFileType = oFile.FileType
        Else
            oImportFormulas = New clCSVImport(strFileName, Nothing, Nothing, Nothing, True)
        End If
        ' Sets the offset after the branch, so both sources parse with CellOffsetRow 1.
        oImportFormulas.CellOffsetRow = 1
        oImportFormulas.Parse(DataBlock)

        Dim dtImport As DataTable = oImportFormulas.Recordset

        ' Derives the column assignment from the parsed table itself rather than from a
        ' caller-supplied mapping.
        Dim dColumnAssignment As Dictionary(Of String, String) = clImport.AutoAssignColumns(DataBlock, dtImport)

        Dim oImportAllowedTables As New Dictionary(Of TableMap.Entry, clImport.clImportRights)
        ' Only the xtbl.TH table may be written, with both rights flags True.
        oImportAllowedTables.Add(xtbl.TH.Table, New clImport.clImportRights(True, True))

        Dim oConfig = New clImport.clImportConfiguration
        ' Progress is reported through oProgress, and the call passes an empty string, True and a
        ' default configuration.
        clImport.ImportData(DataBlock, oImportAllowedTables, dtImport, dColumnAssignment, oProgress, String.Empty, True, oConfig)
    End Sub

    ''' <summary>
    ''' Intervall, Periods and Level are nullable, so an empty field can stay empty.
    ''' </summary>
    <FieldID(“I0800”)> Public Property Name As String
    <FieldID(“I0803”)> Public Property Intervall As clCalcTerms.enCalcTermTypes?
    <FieldID(“I0804”)> Public Property Periods As Integer?
    <FieldID(“I0805”)> Public Property Reason As String
    <FieldID(“I0808”)> Public Property Reason2 As String
    <FieldID(“I0806”)> Public Property Reasons As String
    <FieldID(“I0810”)> Public Property Level As Integer?
End Class
