' Selects contracts through optional filters, hands each one to a clProvMassAction, and books
' grouped provision values as transactions. CalcTempProvision and BatchInsertProvision build a
' grouped contract query from comma-separated filters or a stored contract query
' (GetContractCondition), then start runners that re-derive target provisions
' (UpdateProvisionSingleContract) and, for temporary runs, execute each provision type's script
' and save the results to temp. Target provisions come from clSollProv, which reads rows of
' dbo.SollProvision once per product and tariff into the data-engine cache and walks the structure
' upline per carer. CreateCarerTransactions and CreateAccountingTransactions group unbooked 34xxx
' rows, write one transaction per group and stamp the source rows, checking the updated row count
' against the group count.
Imports System.Data.Common
Imports System.Text
Imports garveLin.mdFieldmap
Imports Microsoft.Data.SqlClient
Imports mimevel.common.Exceptions
Imports System.Xml.Linq

Public Module mdProvision

    ''' <summary>
    ''' Setting-name prefixes and keys for the provision calculation filters and parameters; the
    ''' filter keys all share the ProvCalcFilter prefix.
    ''' </summary>
    Friend Const ProvCalcFilterPrefix As String = "ProvCalcFilter"
    Friend Const ProvCalcUsePrefix As String = "ProvCalcUse"

    Public Const ProvCalcParameterPrefix = "ProvCalcParameter"
    Public Const SettingUseFilter = "ProvCalcUseLimit"
    Public Const SettingUseParameter = "ProvCalcUseParameter"
    Public Const SettingLimitProduct = "ProvCalcFilterProduct"
    Public Const SettingLimitTariff = "ProvCalcFilterTariff"
    Public Const SettingLimitContract = "ProvCalcFilterContract"
    Public Const SettingLimitAgent = "ProvCalcFilterAgent"
    Public Const SettingLimitDistributor = "ProvCalcFilterDistributor"
    Public Const SettingLimitProvType = "ProvCalcFilterProvType"
    Public Const SettingLimitTransaction = "ProvCalcFilterTransaction"
    Public Const SettingLimitContractQuery = "ProvCalcFilterContractQuery"

    Public Enum enProvCalcState
        ''' <summary>
        ''' Provision ist nie berechnet worden
        ''' </summary>
        enCleared
        ''' <summary>
        ''' Ein Berechnungs-Job wurde angestossen
        ''' </summary>
        enRunning
        ''' <summary>
        ''' Provision erfolgreich berechnet
        ''' </summary>
        enSuccessfull
    End Enum

    Public Enum enProvCalcMode
        enAll
        enContractProvision
        enOverallProvision
    End Enum

    ''' <summary>
    ''' Overload that forwards every argument unchanged and passes Nothing as the contract query, so
    ''' only the explicit filter lists restrict the selection.
    ''' </summary>
    Public Sub CalcTempProvision(
        ByVal oProgress As clProgressCallback,
        ByVal dStichtag As Date,
        ByVal oCompany As clCompany,
        ByVal strLimit2Betreuer As String,
        ByVal strLimit2Vertrag As String,
        ByVal strLimit2Product As String,
        ByVal strLimit2Tarif As String,
        ByVal strLimit2ZahlFirma As String,
        ByVal strLimit2ProvType As String,
        ByVal strLimit2Transaction As String,
        ByVal oDataBlock As clDataBlock
    )

        CalcTempProvision(
            oProgress,
            dStichtag,
            oCompany,
            strLimit2Betreuer,
            strLimit2Vertrag,
            strLimit2Product,
            strLimit2Tarif,
            strLimit2ZahlFirma,
            strLimit2ProvType,
            strLimit2Transaction,
            Nothing,
            oDataBlock
        )

    End Sub

    ''' <summary>
    ''' Builds one grouped select over the five fields, narrows it with the filters, loads the
    ''' matching contracts and runs a clProvMassAction in enTempProv mode. Errors in the stored
    ''' contract query end the run with oProgress.Done(False); any other exception is shown through
    ''' ShowError and not rethrown.
    ''' </summary>
    Public Sub CalcTempProvision(
        ByVal oProgress As clProgressCallback,
        ByVal dStichtag As Date,
        ByVal oCompany As clCompany,
        ByVal strLimit2Betreuer As String,
        ByVal strLimit2Vertrag As String,
        ByVal strLimit2Product As String,
        ByVal strLimit2Tarif As String,
        ByVal strLimit2ZahlFirma As String,
        ByVal strLimit2ProvType As String,
        ByVal strLimit2Transaction As String,
        ByVal strLimitContractSQL As String,
        ByVal oDataBlock As clDataBlock
    )

        Try
            Dim oSQL As New clSQLQuery(oDataBlock)
            Dim oPossiblePolicen As clPossibleObjectsList
            Dim oProv As clProvMassActionRunner.ProvRunnerData

            ' A grouped select, so each combination of the five fields yields one row and a
            ' contract matched by several rows of the joined data is listed once.
            oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
            oSQL.AddFields({"20000", "20999", "20629", "20650", "30009"})
            ' These two equality clauses carry True as their last argument, unlike the value
            ' filters below, and pair 20000 with 30620 and 20999 with 30720;
            ' BatchInsertProvision's count subquery uses the same pairing.
            oSQL.AddSimpleWhereClause(
                "20000",
                "30620",
                "",
                clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                mdPublicEnums.enClause_Operator.Clause_Equals,
                mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                True
            )
            oSQL.AddSimpleWhereClause(
                "20999",
                "30720",
                "",
                clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                mdPublicEnums.enClause_Operator.Clause_Equals,
                mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                True
            )
            oSQL.AddOrderClause("20000", False, "")
            ' Always restricts field 30009 to True, whatever filters follow.
            oSQL.AddSimpleWhereClause(
                "30009",
                True,
                "",
                clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                mdPublicEnums.enClause_Operator.Clause_Equals,
                mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                False
            )

            ' Filter precedence: an explicit contract list wins; only without it is the stored
            ' contract query used; only without both are the product, tariff, carer,
            ' paying-company, provision-type and transaction filters applied.
            If IsNotEmpty(strLimit2Vertrag) Then

                oSQL.AddSimpleWhereClause(
                    "20000",
                    ParamSplit(strLimit2Vertrag, ","),
                    "",
                    clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                    mdPublicEnums.enClause_Operator.Clause_IN,
                    mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                    False
                )

            Else

                ' The stored query is resolved into a literal OR-list of field 20000/20999 pairs
                ' by GetContractCondition and appended as one AND clause.
                If IsNotEmpty(strLimitContractSQL) Then
                    Dim stbQuery As New StringBuilder

                    Try
                        ' GetContractCondition returns True on every path that finishes, so a
                        ' faulty query surfaces as an exception and reaches the Catch below.
                        If GetContractCondition(oDataBlock, strLimitContractSQL, stbQuery) Then
                            oSQL.AddComplexWhereClause(
                                stbQuery.ToString(),
                                " ",
                                "",
                                mdPublicEnums.enClause_Operator.Clause_NoOperator,
                                mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND
                            )
                        Else
                            ShowHint(_TF("Fehler in der Abfrage für die Verträge:" & vbCrLf &
                                         "{0}", strLimitContractSQL))
                        End If
                    Catch ex As Exception
                        ' Parsing or running the stored query failed: the user sees the query
                        ' text, the progress callback is told the run failed, and no calculation
                        ' starts.
                        ShowHint(_TF("Fehler in der Abfrage für die Verträge:" & vbCrLf &
                                     "{0}", strLimitContractSQL))
                        oProgress.Done(False)
                        Return
                    End Try

                Else

                    ' In VB a string compared with Nothing is compared with "", so an empty filter
                    ' string counts as absent here, the same as Nothing.
                    If strLimit2Product <> Nothing OrElse strLimit2Tarif <> Nothing Then

                        If strLimit2Product <> Nothing Then
                            oSQL.AddSimpleWhereClause(
                            "20999",
                            ParamSplit(strLimit2Product, ","),
                            "",
                            clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                            False
                        )
                        End If
                        If strLimit2Tarif <> Nothing Then
                            oSQL.AddSimpleWhereClause(
                            "20629",
                            ParamSplit(strLimit2Tarif, ","),
                            "",
                            clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                            False
                        )
                        End If

                    End If

                    ' Carer, paying-company and provision-type filters work on the joined fields
                    ' 30650, 30623 and 30633, each as an IN list from the comma-separated text.
                    If strLimit2Betreuer <> Nothing OrElse strLimit2ZahlFirma <> Nothing OrElse strLimit2ProvType <> Nothing Then
                        If strLimit2Betreuer <> Nothing Then
                            oSQL.AddSimpleWhereClause(
                            "30650",
                            ParamSplit(strLimit2Betreuer, ","),
                            "",
                            clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                            False
                         )
                        End If

                        If strLimit2ZahlFirma <> Nothing Then
                            oSQL.AddSimpleWhereClause(
                            "30623",
                            ParamSplit(strLimit2ZahlFirma, ","),
                            "",
                            clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                            False
                        )
                        End If

                        If strLimit2ProvType <> Nothing Then
                            oSQL.AddSimpleWhereClause(
                            "30633",
                            ParamSplit(strLimit2ProvType, ","),
                            "",
                            clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                            False
                        )
                        End If
                    End If

                    ' Transaction filter: a separate query lists field 60620 for the given 60006
                    ' values, and its SQL text is embedded as a sub-select, so only contracts
                    ' whose 20000 appears in that result remain.
                    If strLimit2Transaction <> Nothing Then
                        Dim oTransSql As New clSQLQuery(oDataBlock)

                        oTransSql.AddFields({"60620"})
                        oTransSql.AddSimpleWhereClause(
                            "60006",
                            ParamSplit(strLimit2Transaction, ","),
                            "",
                            clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                            False
                        )

                        ' The sub-select is wrapped in parentheses so the IN operator receives a
                        ' valid list expression.
                        oSQL.AddComplexWhereClause(
                            FieldMap("20000").RealFieldName,
                            "(" & oTransSql.SQL & ")",
                            Nothing,
                            mdPublicEnums.enClause_Operator.Clause_IN,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND
                        )

                    End If
                End If
            End If

            ' These two filters sit outside the precedence branches, so a contract list or a
            ' stored contract query is still narrowed by paying company and provision type.
            If strLimit2ZahlFirma <> Nothing Then
                oSQL.AddSimpleWhereClause(
                    "30623",
                    ParamSplit(strLimit2ZahlFirma, ","),
                    "",
                    clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                    mdPublicEnums.enClause_Operator.Clause_IN,
                    mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                    False
                )
            End If

            If strLimit2ProvType <> Nothing Then
                oSQL.AddSimpleWhereClause(
                    "30633",
                    ParamSplit(strLimit2ProvType, ","),
                    "",
                    clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                    mdPublicEnums.enClause_Operator.Clause_IN,
                    mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND,
                    False
                )
            End If

            ' Sorting by product, tariff and then field 20650, after 20000 was added first above,
            ' fixes the order in which contracts are handed to the mass action.
            oSQL.AddOrderClause("20999", False, "")
            oSQL.AddOrderClause("20629", False, "")
            oSQL.AddOrderClause("20650", False, "")
            ' The whole result is loaded into memory before any calculation starts.
            oPossiblePolicen = New clPossibleObjectsList(oDataBlock, oDataBlock.GetDataEngine().GetDataTableFromQuery(oSQL.SQL, True, Nothing, -1))

            ' Listeners receive the before event ahead of the run and the after event only when
            ' Start returns without an exception.
            DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enBeforeProvCalculation)
            ' Paying-company and provision-type limits travel to every runner in this one
            ' ProvRunnerData object; Stichtag is the reference date handed to the provision
            ' scripts.
            oProv = New clProvMassActionRunner.ProvRunnerData With {
                .Stichtag = dStichtag,
                .LimitZahlfirmen = ParamSplit(strLimit2ZahlFirma, ","),
                .LimitProvTypes = ParamSplit(strLimit2ProvType, ","),
                .Type = clProvMassActionRunner.enCalcMode.enTempProv
            }
            ' Start runs the mass action over the row identifiers of the loaded list; the With
            ' block exists only to call Start on the new object.
            With New clProvMassAction(
                oDataBlock,
                oProgress,
                oPossiblePolicen.GetObjects(xtbl.VT.Table).Values,
                oProv,
                False
            )
                .Start()
            End With
            DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enAfterProvCalculation)

        Catch ex As Exception
            ' The third argument passed to ShowError is True, as in every ShowError call in this
            ' file.
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Overload that forwards with no stored contract query, so only the explicit filters apply.
    ''' </summary>
    Public Sub BatchInsertProvision(
        ByVal strFilterBetreuerNr As String,
        ByVal strFilterVertragsNr As String,
        ByVal strFilterProduct As String,
        ByVal strFilterTarif As String,
        ByVal oProgress As clProgressCallback,
        ByVal oDataBlock As clDataBlock
    )
        BatchInsertProvision(strFilterBetreuerNr, strFilterVertragsNr, strFilterProduct, strFilterTarif, Nothing, oProgress, oDataBlock)
    End Sub

    ''' <summary>
    ''' Selects contracts for a first insert of provisions and runs a clProvMassAction in
    ''' enInsertProv mode, which derives and saves target provisions per contract without running
    ''' the calculation scripts.
    ''' </summary>
    Public Sub BatchInsertProvision(
        ByVal strFilterBetreuerNr As String,
        ByVal strFilterVertragsNr As String,
        ByVal strFilterProduct As String,
        ByVal strFilterTarif As String,
        ByVal strFilterContractSQL As String,
        ByVal oProgress As clProgressCallback,
        ByVal oDataBlock As clDataBlock
    )

        ' clSQL selects the contracts; clSQL4Trans becomes a correlated count subquery placed in
        ' clSQL's where clause.
        Dim clSQL As New clSQLQuery(oDataBlock)
        Dim clSQL4Trans As New clSQLQuery(oDataBlock)

        clSQL.AddField("20000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        clSQL.AddField("20999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        clSQL.AddField("20629", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        clSQL.AddField("20650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

        ' As in CalcTempProvision, an explicit contract list takes precedence over the stored
        ' contract query; the carer, product and tariff filters below apply in both cases.
        If IsNotEmpty(strFilterVertragsNr) Then
            clSQL.AddSimpleWhereClause("20000", ParamSplit(strFilterVertragsNr, ","), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        Else
            If IsNotEmpty(strFilterContractSQL) Then
                Dim stbQuery As New Text.StringBuilder

                Try
                    If GetContractCondition(oDataBlock, strFilterContractSQL, stbQuery) Then
                        clSQL.AddComplexWhereClause(
                            stbQuery.ToString(),
                            " ",
                            "",
                            mdPublicEnums.enClause_Operator.Clause_NoOperator,
                            mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND
                        )
                    Else
                        ShowHint(_TF("Fehler in der Abfrage für die Verträge:" & vbCrLf &
                                     "{0}", strFilterContractSQL))
                    End If
                Catch ex As Exception
                    ' A failing stored query aborts the whole insert and reports failure through
                    ' the progress callback.
                    ShowHint(_TF("Fehler in der Abfrage für die Verträge:" & vbCrLf &
                                 "{0}", strFilterContractSQL))
                    oProgress.Done(False)
                    Return
                End Try
            End If
        End If

        ' Unlike CalcTempProvision, the carer filter here works on contract field 20650 and not on
        ' 30650.
        If IsNotEmpty(strFilterBetreuerNr) Then
            clSQL.AddSimpleWhereClause("20650", ParamSplit(strFilterBetreuerNr, ","), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        End If

        If IsNotEmpty(strFilterProduct) Then
            clSQL.AddSimpleWhereClause("20999", ParamSplit(strFilterProduct, ","), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        End If

        If IsNotEmpty(strFilterTarif) Then
            clSQL.AddSimpleWhereClause("20629", ParamSplit(strFilterTarif, ","), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        End If

        ' Counts field 30000 for the outer contract, pairing 30620 with 20000 and 30720 with 20999
        ' in the same way CalcTempProvision joins them.
        clSQL4Trans.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        clSQL4Trans.AddField("30000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")
        clSQL4Trans.AddSimpleWhereClause("30620", "20000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
        clSQL4Trans.AddSimpleWhereClause("30720", "20999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
        ' The clause compares that count subquery with 0 (its third argument is 20003), so only
        ' contracts with no matching 30xxx rows remain; contracts that already have such rows are
        ' not inserted again.
        clSQL.AddComplexWhereClause(clSQL4Trans.SQL, 0, "20003", mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)

        clSQL.AddOrderClause("20999", False, "")
        clSQL.AddOrderClause("20629", False, "")
        clSQL.AddOrderClause("20650", False, "")

        Dim oPossiblePolicen As clPossibleObjectsList
        Dim oProv As clProvMassActionRunner.ProvRunnerData

        ' All selected contracts are read in one go, before the event fires and before the runners
        ' start.
        oPossiblePolicen = New clPossibleObjectsList(oDataBlock, oDataBlock.GetDataEngine().GetDataTableFromQuery(clSQL.SQL, True, Nothing, -1))

        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enBeforePreCalculation)

        ' Only Type is set; the runner's PreCalculation path does not read Stichtag or the limits.
        oProv = New clProvMassActionRunner.ProvRunnerData With {
            .Type = clProvMassActionRunner.enCalcMode.enInsertProv
        }

        With New clProvMassAction(
            oDataBlock,
            oProgress,
            oPossiblePolicen.GetObjects(xtbl.VT.Table).Values,
            oProv,
            False
        )
            .Start()
        End With

    End Sub

    ''' <summary>
    ''' Turns a stored contract query into a parenthesised OR-list of literal 20000/20999 pairs that
    ''' is appended to oSB. Example: result rows (A1,P1) and (A2,P2) give "((f20000 = 'A1' AND
    ''' f20999 = 'P1') OR (f20000 = 'A2' AND f20999 = 'P2'))", using the real column names; no rows
    ''' give "( 0 = 1)", which matches nothing.
    ''' </summary>
    Private Function GetContractCondition(ByVal oDataBlock As clDataBlock, ByVal strLimitContractSQL As String, oSB As StringBuilder) As Boolean
        Dim nRowIdx As Integer = 0
        Dim strQuery As String

        ' Designer-generated queries carry their definition as XML after the marker comment; that
        ' path is taken only when the new query designer setting is on as well.
        If Settings.DBProps.UseNewQueryDesigner.Value AndAlso
           strLimitContractSQL.Contains("--GeneratedBySqlDesignerV2") Then

            Dim oDesigner As New clSqlDesigner(oDataBlock)
            Dim strXml As String
            Dim xmlSelect As XDocument

            ' Everything after the marker text is taken as the XML document; any SQL before the
            ' marker is ignored on this path.
            strXml = strLimitContractSQL.Substring(strLimitContractSQL.IndexOf("--GeneratedBySqlDesignerV2") + "--GeneratedBySqlDesignerV2".Length)
            xmlSelect = XDocument.Parse(strXml)
            oDesigner.LoadFromXml(xmlSelect)

            ' The user's select list is replaced by exactly 20000 then 20999, taken from the table
            ' whose TableID is "20", so column 0 and column 1 of the reader below always mean
            ' these two fields.
            oDesigner.RemoveAllSelectedFields()

            oDesigner.AddSelectedField(New clSqlDesignerSelectedField(FieldMap("20000"),
                                                                      oDesigner.GetSelectedTableList().Find(Function(oTableEntry) oTableEntry.moTable.TableID = "20")),
                                       -1)

            oDesigner.AddSelectedField(New clSqlDesignerSelectedField(FieldMap("20999"),
                                                                      oDesigner.GetSelectedTableList().Find(Function(oTableEntry) oTableEntry.moTable.TableID = "20")),
                                       -1)

            strQuery = oDesigner.GetAsSql()
        Else
            ' Plain SQL path: clSQLSplit swaps only the SELECT part, keeping FROM and WHERE, so
            ' the select list again becomes 20000 then 20999.
            Dim oSplit As New clSQLSplit(strLimitContractSQL)

            oSplit.SQLSelect = String.Empty
            oSplit.AppendSQLSelect(FieldMap("20000").RealFieldName)
            oSplit.AppendSQLSelect(FieldMap("20999").RealFieldName)
            strQuery = oSplit.SQLOutputString()

        End If

        ' The opening and closing parentheses keep the OR chain together when it is ANDed onto the
        ' caller's where clause.
        oSB.Append("("c)

        ' The query runs through the data engine at once; each row read becomes one pair
        ' condition.
        Using dbRead = oDataBlock.GetDataEngine().GetDataReaderFromQuery(strQuery, True, Nothing, True, True, -1)

            Do While dbRead.Read()
                ' The first pair gets no leading OR; every later pair is joined with " OR ".
                If nRowIdx > 0 Then
                    oSB.Append(" OR ")
                End If

                ' Both values are read as strings and single quotes are doubled, so a value such
                ' as O'Neil becomes 'O''Neil' and stays one literal; GetString requires both
                ' columns to hold text.
                oSB.AppendFormat("({0} = '{1}' AND {2} = '{3}')",
                                 FieldMap("20000").RealFieldName,
                                 dbRead.GetString(0).Replace("'", "''"),
                                 FieldMap("20999").RealFieldName,
                                 dbRead.GetString(1).Replace("'", "''"))
                nRowIdx += 1
            Loop

            ' Without this filler an empty match would leave "()", which is not a valid condition.
            If nRowIdx = 0 Then
                oSB.Append(" 0 = 1")
            End If
        End Using

        oSB.Append(")"c)

        ' Returns True on every completed path; all failures arrive as exceptions.
        Return True

    End Function

    ''' <summary>
    ''' Tree-based calculation: builds a clCarerTree for the company's provision procedure at the
    ''' reference date, runs RunProvTreeCalculation over it, and saves the resulting transactions to
    ''' temp when it returns 0.
    ''' </summary>
    Public Sub CalcTempProvision2(
        ByVal oProgress As clProgressCallback,
        ByVal dStichtag As Date,
        ByVal oCompany As clCompany,
        ByVal strLimit2Betreuer As String,
        ByVal strLimit2Vertrag As String,
        ByVal strLimit2Product As String,
        ByVal strLimit2Tarif As String,
        ByVal oDataBlock As clDataBlock
    )

        Dim oTree As New clCarerTree(oDataBlock)
        Dim strProcedureName As String
        Dim oProv As New clMyCollection(Of clProvTransaction)(oDataBlock)

        ' Nothing is calculated when the company has no provision procedure, or when a contract
        ' filter is given, since a contract filter is not used on this path; the product and
        ' tariff limits are not used either.
        If IsNothing(oCompany.CompProvProcedure) Then
            Exit Sub
        End If

        If strLimit2Vertrag <> Nothing Then
            Exit Sub
        End If

        strProcedureName = oCompany.CompProvProcedure
        oTree.BuildTree(oDataBlock, oProgress, strProcedureName, Nothing, Nothing, dStichtag)
        ' Transactions are saved only when RunProvTreeCalculation returns 0 and they are not saved
        ' when it returns any other value.
        If RunProvTreeCalculation(strProcedureName, oTree, oProv, dStichtag, oDataBlock) = 0 Then

            Dim oTransactionList As New List(Of clProvTransaction)

            If Not oProv.IsEmpty Then
                oTransactionList.AddRange(oProv.List)
                DumpProvision(oTransactionList, oDataBlock)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves each transaction with Save2Temp and then clears the caller's list, so the list passed
    ''' in is empty afterwards.
    ''' </summary>
    Private Sub DumpProvision(ByVal clCache As List(Of clProvTransaction), ByVal oDataBlock As clDataBlock)

        For Each oTrans As clProvTransaction In clCache
            oTrans.Save2Temp(oDataBlock)
        Next
        clCache.Clear()
    End Sub

    ''' <summary>
    ''' Loads every row of table xtbl.BY with all its fields and wraps each in a
    ''' clCarerTransactionType keyed by row key; Dictionary.Add throws if two rows share a key.
    ''' </summary>
    Public Function GetCarerTransactionTypes(ByVal oDataBlock As clDataBlock) As Dictionary(Of String, clCarerTransactionType)
        Dim oTable As TableMap.Entry
        Dim oFields As clSQLQueryNew.clFieldList
        Dim oResult As Dictionary(Of String, clCarerTransactionType)

        oTable = xtbl.BY.Table
        oFields = New clSQLQueryNew.clFieldList
        oFields.AddRange(oTable.Fields)
        oResult = New Dictionary(Of String, clCarerTransactionType)
        For Each oRow In oDataBlock.GetDataEngine().GetListNew(oTable, Nothing, oFields, Nothing, Nothing, Nothing, -1, 0, False).Rows
            oResult.Add(oRow.Key, New clCarerTransactionType(oDataBlock, oRow))
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Returns the clFondsTransactionType rows of xtbl.BT whose field 61999 equals the company key,
    ''' keyed by row key.
    ''' </summary>
    Public Function GetCompanyTransactionTypes(ByVal oDataBlock As clDataBlock, oCompany As clCompany) As Dictionary(Of String, clFondsTransactionType)
        Dim oQuery As clSQLQueryNew
        Dim oResult As Dictionary(Of String, clFondsTransactionType)

        oQuery = New clSQLQueryNew(xtbl.BT.Table, enSqlFlags.None)
        oQuery.Where.AddSimplePart("61999", oCompany.Key)
        oResult = New Dictionary(Of String, clFondsTransactionType)
        For Each oRowData In oQuery.GetRowDataList(oDataBlock)
            oResult.Add(oRowData.Key, New clFondsTransactionType(oDataBlock, oRowData))
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Old booking system: groups unbooked provision rows, writes one clCarerTransaction per group
    ''' under a new set number and stamps the source rows with the transaction ID. Returns that set
    ''' number; dDate, when given, limits the groups to that value of field 34003.
    ''' </summary>
    Public Function CreateCarerTransactions(ByVal oDataBlock As clDataBlock, ByVal dDate As Object, Optional ByVal strText As String = "Provision") As Integer
        ' The guard comes first, so the function never runs under the new booking system.
        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            Throw New System.ArgumentException("Die Funktion ""CreateCarerTransactions"" darf  im neuen Provisionsbuchungssystem nicht aufgerufen werden.")
        End If

        Dim oSQL As New clSQLQuery(oDataBlock)
        Dim oSQLUpdate As clSQLQuery
        Dim oTrans As clCarerTransaction
        Dim objCurrencyConv(,), obj4Trans(,) As Object
        Dim lRow As Integer
        Dim strCarerCompany As String
        Dim oCurrencyCodes As New clSCollection
        Dim oSQLC As New clSQLQuery(oDataBlock)
        Dim oTSCol As Dictionary(Of String, clCarerTransactionType)
        Dim nTransactionSetNumber As Integer
        Dim oComp As clCompany
        Dim nCountProv As Integer
        Dim dSumProv As Decimal

        oTSCol = GetCarerTransactionTypes(oDataBlock)
        nTransactionSetNumber = -1
        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            nTransactionSetNumber = clFondsTransactionSet.GetNextTransactionSetNumber(oDataBlock)
        Else
            ' The new set number is one more than the current maximum of field 51803; a maximum of
            ' 41 gives set 42.
            nTransactionSetNumber = CInt(mdTypes.MakeInt(oDataBlock.GetDom("51803", enDOMFunction.DOMMax))) + 1
        End If

        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            oSQLC.AddFields({"64000", "64800"})
        Else
            oSQLC.AddFields({"54000", "54800"})
        End If
        ' Currency code map: column 1 of each row is the key and column 0 the value; group
        ' currencies found in the map are replaced by the mapped value, all others are used
        ' unchanged.
        objCurrencyConv = oDataBlock.GetDataEngine().GetListFromQuery(oSQLC, False, False, Nothing, True, -1)
        oCurrencyCodes.AllowItemAssignments = True
        For lRow = LBound(objCurrencyConv, 1) To UBound(objCurrencyConv, 1)
            oCurrencyCodes(objCurrencyConv(lRow, 1)) = objCurrencyConv(lRow, 0)
        Next

        ' Result columns by index: 0=34650, 1=34003, 2=34005, 3=sum of 34800, 4=34623, 5=34999,
        ' 6=34009, 7=34633, 8=count of 34000; the indexes into obj4Trans below depend on this
        ' field order.
        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        oSQL.AddField("34650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34003", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34005", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34800", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34623", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34009", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34633", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")
        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            oSQL.AddSimpleWhereClause("34360", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        Else
            ' Only rows without a transaction ID in 34651 are grouped, so rows booked by an
            ' earlier run are left out.
            oSQL.AddSimpleWhereClause("34651", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        End If
        oSQL.AddOrderClause("34623", False, "")
        oSQL.AddOrderClause("34633", False, "")
        oSQL.AddOrderClause("34003", False, "")
        oSQL.AddOrderClause("34005", False, "")
        oSQL.AddOrderClause("34009", False, "")

        ' dDate is an Object so callers can pass Nothing for all dates.
        If Not IsNothing(dDate) Then
            oSQL.AddSimpleWhereClause("34003", dDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
        End If

        obj4Trans = oDataBlock.GetDataEngine().GetListFromQuery(oSQL, False, False, Nothing, True, -1)
        oComp = Nothing
        nCountProv = 0
        dSumProv = 0
        ' A Nothing result means there are no groups; the function then still returns the new set
        ' number.
        If Not IsNothing(obj4Trans) Then
            For lRow = LBound(obj4Trans, 1) To UBound(obj4Trans, 1)

                strCarerCompany = MakeText(obj4Trans(lRow, 4))
                ' The company is reloaded only when it changes; sorting by 34623 first keeps all
                ' rows of one company together.
                If oComp Is Nothing OrElse strCarerCompany <> oComp.ShortName Then
                    oComp = New clCompany(oDataBlock, strCarerCompany)
                End If

                If Not Settings.DBProps.UseNewProvBookingSystem.Value Then
                    oTrans = New clCarerTransaction(oDataBlock)
                    oTrans.BetreuerNr = MakeText(obj4Trans(lRow, 0))
                    oTrans.TransactionDate = obj4Trans(lRow, 1)
                    oTrans.TransactionNr = nTransactionSetNumber
                    Dim strCurrency As String = MakeText(obj4Trans(lRow, 2))
                    If oCurrencyCodes.Exists(strCurrency) Then
                        oTrans.TransactionCurrency = MakeText(oCurrencyCodes.Item(strCurrency))
                    Else
                        oTrans.TransactionCurrency = strCurrency
                    End If
                    ' The booking key is the company's provision account plus column 6; for
                    ' example 4000 + 12 gives 4012, which must exist among the carer transaction
                    ' types or the run stops with an exception.
                    oTrans.TransactionType = oComp.CompKontoProvision + MakeInt(obj4Trans(lRow, 6))
                    If Not oTSCol.ContainsKey(oTrans.TransactionType.ToString) Then
                        Throw New MimevelException("Der Buchungsschluessel " & oTrans.TransactionType.ToString & " ist in der Datenbank nicht vorhanden")
                    End If
                    With oTSCol.Item(oTrans.TransactionType.ToString)
                        oTrans.VAT_Original = .VAT
                        ' A type with VAT 0 takes the summed value as is; otherwise the carer's
                        ' VAT flag decides when AutoCalcVAT is on, and VAT applies in all cases
                        ' when it is off.
                        If .VAT = 0 Then
                            oTrans.TransactionValue = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                            oTrans.VAT = 0
                        Else
                            Dim bVAT As Boolean
                            If Settings.DBProps.AutoCalcVAT.Value Then
                                bVAT = New clCarer(oDataBlock, oTrans.BetreuerNr).VAT
                            Else
                                bVAT = True
                            End If
                            ' VATIncl decides whether the summed value is stored as the gross
                            ' TransactionValue or as ValueExclVAT.
                            If bVAT Then
                                oTrans.VAT = .VAT
                                If .VATIncl Then
                                    oTrans.TransactionValue = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                                Else
                                    oTrans.ValueExclVAT = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                                End If

                            Else
                                If .VATIncl Then
                                    oTrans.VAT = .VAT
                                    oTrans.TransactionValue = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                                    oTrans.TransactionValue = oTrans.ValueExclVAT
                                Else
                                    oTrans.TransactionValue = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                                End If
                                oTrans.VAT = 0
                            End If

                        End If
                    End With

                    ' Number of source rows in this group, compared below with the number of rows
                    ' the update changes.
                    Dim nProvCount As Integer = MakeInt(obj4Trans(lRow, 8))

                    oTrans.TransactionText = strText & " " & strCarerCompany
                    oTrans.Company = oComp.ShortName
                    oTrans.Save()

                    ' The update matches exactly the group's key fields and still requires an
                    ' empty 34651, so rows booked meanwhile by someone else are not overwritten.
                    oSQLUpdate = New clSQLQuery(oDataBlock)
                    oSQLUpdate.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                    oSQLUpdate.AddSimpleWhereClause("34650", oTrans.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    oSQLUpdate.AddSimpleWhereClause("34003", oTrans.TransactionDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    oSQLUpdate.AddSimpleWhereClause("34623", strCarerCompany, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    oSQLUpdate.AddSimpleWhereClause("34651", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    oSQLUpdate.AddSimpleWhereClause("34005", obj4Trans(lRow, 2), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    oSQLUpdate.AddSimpleWhereClause("34009", obj4Trans(lRow, 6), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    oSQLUpdate.AddFieldAndValue("34651", oTrans.TransactionID, clSQLQuery.enExpressionType.NormalField)
                    oSQLUpdate.AddFieldAndValue("34900", True, clSQLQuery.enExpressionType.NormalField)
                    Dim nUpdates As Integer = -1
                    ' nUpdates receives the number of affected rows; the cache for "34" is emptied
                    ' afterwards so later reads do not use the old values.
                    oDataBlock.GetDataEngine().ExecLayer.Execute(oSQLUpdate.SQL, True, -1, True, nUpdates)
                    oDataBlock.GetDataEngine().EmptyCache("34")
                    ' A mismatch means the group changed between the select and the update; the
                    ' exception stops the loop after this transaction was already saved.
                    If nProvCount <> nUpdates Then
                        Throw New MimevelException(_T("Fehler beim Aktualisieren der Provisions-Transaktion-Nummer", Nothing))
                    End If
                End If
            Next
        End If

        ' When the loop has run, oComp holds the company of the last row, and the set is stored
        ' under that company.
        If oComp IsNot Nothing Then
            clFondsTransactionSet.StoreTransactionSet(oDataBlock, nTransactionSetNumber, clFondsTransactionSet.enTransactionSetType.enProvision, oComp.Key, nCountProv, dSumProv, -1, 0D, Nothing, Nothing)
        End If

        Return nTransactionSetNumber

    End Function

    ''' <summary>
    ''' New booking system: for the given provision rows, writes one clFondsTransaction_new per
    ''' group of carer, date, currency, company, sum, booking field and provision type, each in its
    ''' own database transaction, and stamps the source rows. Returns the set number, or -1 when the
    ''' input is empty or a company lacks a payout currency.
    ''' </summary>
    Public Function CreateAccountingTransactions(ByVal oDataBlock As clDataBlock, ByVal arrPBs() As clRowIdentifier, Optional ByVal strText As String = "Provision",
                                                 Optional ByVal dDueDate As Date? = Nothing, Optional ByVal nBankAccount As Integer? = Nothing, Optional strName As String = Nothing,
                                                 Optional ByVal oProgress As clProgressCallback = Nothing) As Integer
        Dim nTransactionSetNumber As Integer = -1
        Dim arrMissingCurrency As List(Of String)
        Dim oSQL As clSQLQuery
        Dim oSQLUpdate As clSQLQuery
        Dim objCurrencyConv(,), obj4Trans(,) As Object
        Dim lRow As Integer
        Dim strCarerCompany As String
        Dim oCurrencyCodes As clSCollection
        Dim oSQLC As clSQLQuery
        Dim nCountProv As Integer
        Dim nCountFailed As Integer
        Dim oComp As clCompany = Nothing
        Dim dSumProv As Decimal
        Dim dictOposTypes As Dictionary(Of String, clFondsTransactionType)
        Dim lstAccountsWithoutBookingRule As List(Of Integer)

        If Not Settings.DBProps.UseNewProvBookingSystem.Value Then
            Throw New System.ArgumentException("Die Funktion ""CreateAccountingTransactions"" darf  im alten Provisionsbuchungssystem nicht aufgerufen werden.")
        End If

        ' Nothing or an empty array returns -1 before any query runs or any set number is drawn.
        If arrPBs Is Nothing OrElse arrPBs.Length = 0 Then
            Return -1
        End If

        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            With New clSQLQueryNew(xtbl.MN.Table, enSqlFlags.None)

                .From.AddTable(xtbl.AF.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                .From.AddTable(xtbl.PB.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

                ' Sub-select of the paying companies (34623) of exactly the given rows; each row
                ' identifier becomes one condition and they are ORed together.
                Dim oPBQuery As New clSQLQueryNew(xtbl.PB.Table, enSqlFlags.None)

                With oPBQuery
                    .Fields.Add("34623")
                    .Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
                    For Each oID In arrPBs
                        .Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oID))
                    Next
                End With
                ' Keeps only entries whose 23000 is one of those paying companies and whose 24664
                ' is empty or null; with Distinct each company appears once in the list.
                .Where.AddSimpleInPart("23000", oPBQuery)

                .Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("24664"))

                .Fields.Add("23000")
                .Fields.Add("23999")
                .Distinct = True

                arrMissingCurrency = New List(Of String)
                For Each oRow In .GetRowDataList(oDataBlock)
                    arrMissingCurrency.Add(oRow.Key)
                Next
            End With

            ' If any such company exists, the user is told which and nothing is booked.
            If arrMissingCurrency.Count > 0 Then
                If arrMissingCurrency.Count = 1 Then
                    ShowHint(_TF("In der gewählten Abrechnungsfirma {0} ist für die Auszahlung keine Währung konfiguriert. Bitte erfassen Sie im Reiter ""Buchhaltungs-Konfiguration"" die gewünschte Währung.", arrMissingCurrency(0)))
                Else
                    ShowHint(_TF("In den gewählten Abrechnungsfirmen {0} ist für die Auszahlung keine Währung konfiguriert. Bitte erfassen Sie im Reiter ""Buchhaltungs-Konfiguration"" die gewünschte Währung.", String.Join(",", arrMissingCurrency.ToArray())))
                End If
                Return -1
            End If
        Else
            Throw New MimevelException("CreateAccountingTransactions without setting UseNewProvBookingSystem is not allowed")
        End If

        oSQL = New clSQLQuery(oDataBlock)
        oCurrencyCodes = New clSCollection
        oSQLC = New clSQLQuery(oDataBlock)

        nTransactionSetNumber = -1
        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            ' A new set number is drawn before any booking; it is returned even when no group
            ' could be booked.
            nTransactionSetNumber = clFondsTransactionSet.GetNextTransactionSetNumber(oDataBlock)
        Else
            nTransactionSetNumber = CInt(mdTypes.MakeInt(oDataBlock.GetDom("51803", enDOMFunction.DOMMax))) + 1
        End If

        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            oSQLC.AddFields({"64000", "64800"})
        Else
            oSQLC.AddFields({"54000", "54800"})
        End If
        objCurrencyConv = oDataBlock.GetDataEngine().GetListFromQuery(oSQLC, False, False, Nothing, True, -1)
        oCurrencyCodes.AllowItemAssignments = True
        For lRow = LBound(objCurrencyConv, 1) To UBound(objCurrencyConv, 1)
            oCurrencyCodes(objCurrencyConv(lRow, 1)) = objCurrencyConv(lRow, 0)
        Next

        ' Same grouped columns and indexes as in CreateCarerTransactions, so column 0 is the
        ' carer, 1 the date, 2 the currency, 3 the sum, 6 the booking field, 7 the provision type
        ' and 8 the count.
        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        oSQL.AddField("34650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34003", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34005", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34800", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34623", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34009", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34633", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        oSQL.AddField("34000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")
        ' The two SUB_OR clauses together accept 34360 empty or null, so only rows without a
        ' booking reference are grouped.
        oSQL.AddSimpleWhereClause("34360", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
        oSQL.AddSimpleWhereClause("34360", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)

        oSQL.AddOrderClause("34623", False, "")
        oSQL.AddOrderClause("34633", False, "")
        oSQL.AddOrderClause("34003", False, "")
        oSQL.AddOrderClause("34005", False, "")
        oSQL.AddOrderClause("34009", False, "")

        ' The groups are built only from the rows passed in arrPBs.
        oSQL.AddSimpleWhereClause("34000", arrPBs.Select(Function(oID) oID.Key).ToArray(), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

        obj4Trans = oDataBlock.GetDataEngine().GetListFromQuery(oSQL, False, False, Nothing, True, -1)
        oComp = Nothing
        nCountProv = 0
        nCountFailed = 0
        dSumProv = 0
        dictOposTypes = New Dictionary(Of String, clFondsTransactionType)
        lstAccountsWithoutBookingRule = New List(Of Integer)

        Try
            If Not IsNothing(obj4Trans) Then
                Dim oExchangeRateMgr As clExchangeRateManager

                ' Raises the progress maximum by the upper bound of the result array.
                If Not oProgress Is Nothing Then
                    oProgress.ProgressMax += UBound(obj4Trans, 1)
                End If

                oExchangeRateMgr = Nothing

                ' Each group gets its own database transaction, so one failed group is rolled back
                ' without undoing groups committed before it.
                For lRow = LBound(obj4Trans, 1) To UBound(obj4Trans, 1)

                    strCarerCompany = MakeText(obj4Trans(lRow, 4))
                    If oComp Is Nothing OrElse strCarerCompany <> oComp.ShortName Then
                        oComp = New clCompany(oDataBlock, strCarerCompany)
                    End If

                    If Settings.DBProps.UseNewProvBookingSystem.Value Then
                        oDataBlock.GetDataEngine().ExecLayer.BeginTrans(System.Data.IsolationLevel.Unspecified)
                        If Not oProgress Is Nothing Then
                            oProgress.Increment(1, _TF("Erstelle Provision für Vermittler {0}", MakeText(obj4Trans(lRow, 0))))
                        End If

                        ' The new transaction takes its key from the table counter of xtbl.BD and
                        ' the company key as owner, and is marked as a row still to be added.
                        With New clFondsTransaction_new(
                            oDataBlock,
                            New clRowData(New clRowIdentifier(xtbl.BD.Table.GetCounterValue(oDataBlock), oComp.Key, xtbl.BD.Table)) With {
                                .Status = clRowData.enRowStatus.enPreparedForAdding
                            })

                            Dim oAccountingTarget As clAccountingTarget

                            ' The carer number in column 0 is resolved to an accounting target
                            ' whose key and owner become the target of the booking.
                            oAccountingTarget = clAccountingTarget.GetAccountingTarget(oDataBlock, New clRowIdentifier(MakeText(obj4Trans(lRow, 0)), xtbl.BE.Table), Nothing)
                            .TargetID = oAccountingTarget.Key
                            .TargetOwner = oAccountingTarget.Owner
                            .DocumentDate = MakeDate(obj4Trans(lRow, 1), Nothing)
                            .ValutaDate = MakeDate(obj4Trans(lRow, 1), Nothing)

                            .Transaction = nTransactionSetNumber

                            Dim strCurrency As String = MakeText(obj4Trans(lRow, 2))
                            ' A group without currency aborts the whole run; the open database
                            ' transaction is rolled back in the Finally block.
                            If IsEmpty(strCurrency) Then
                                Throw New MimevelException(_T("CurrencyNotEmptyException", Nothing))
                            End If
                            If oCurrencyCodes.Exists(strCurrency) Then
                                .Currency = MakeText(oCurrencyCodes.Item(strCurrency))
                            Else
                                .Currency = strCurrency
                            End If

                            ' A foreign currency is kept in ForeignValue and ForeignCurrency,
                            ' while Value holds the amount converted into the mandator currency.
                            If Not .Currency = oComp.AccountingMandator.Currency Then
                                ' Fremdwährungstransaktion
                                .IsForeignValue = True
                                .ForeignValue = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                                .ForeignCurrency = .Currency
                                .Currency = oComp.AccountingMandator.Currency

                                ' The exchange-rate manager is created on first need and reused
                                ' for all later groups of this run.
                                If oExchangeRateMgr Is Nothing Then
                                    oExchangeRateMgr = New clExchangeRateManager(oDataBlock, Nothing)
                                End If
                                Dim oExchangeRate = oExchangeRateMgr.GetRate(.ValutaDate.Value, oComp.AccountingMandator.ExchangeRateSource, .ForeignCurrency, .Currency)
                                If oExchangeRate Is Nothing Then
                                    Throw New MimevelException(_T("NoExchangeRateAvailable", Nothing))
                                End If
                                ' The converted amount is rounded to two decimals by RoundKfm; the
                                ' rate's valid date, the rate and the source are stored with the
                                ' booking.
                                .Value = MakeDecimal(RoundKfm(CDbl(oExchangeRate.Convert(.ForeignValue.Value, oComp.AccountingMandator.Currency)), 2), Nothing)
                                .ForeignTrade = oExchangeRate.DateValid
                                .ForeignRate = oExchangeRate.Rate
                                .ForeignSource = oComp.AccountingMandator.ExchangeRateSource
                            Else
                                .Value = MakeDecimal(obj4Trans(lRow, 3), Nothing)
                            End If

                            .Vertrieb = oAccountingTarget.Owner

                            .Description = strText & " " & strCarerCompany
                            Dim strProvType As String = MakeText(obj4Trans(lRow, 7))
                            Dim nProvCount As Integer = MakeInt(obj4Trans(lRow, 8))

                            Dim lstTransactionRules As New List(Of clFondsTransactionRule)

                            ' Booking rules for the provision type come from xtbl.VV, restricted
                            ' to the company and to null G2661 and G2800.
                            If IsNotEmpty(strProvType) Then
                                With New clSQLQueryNew(xtbl.VV.Table, enSqlFlags.None)

                                    .Where.AddSimplePart("G2633", strProvType)
                                    .Where.AddSimplePart("G2661", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
                                    .Where.AddSimplePart("G2800", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
                                    .Where.AddSimplePart("G2999", oComp.Key)
                                    lstTransactionRules.AddRange(.GetRows(Of clFondsTransactionRule)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clFondsTransactionRule(db, rd)))

                                End With
                            End If

                            ' With no rule, the account is the booking field plus the company
                            ' provision account and the contra account is the payout account.
                            If lstTransactionRules.Count = 0 Then
                                Dim nAccount As Integer

                                nAccount = MakeInt(obj4Trans(lRow, 6)) + oComp.CompKontoProvision
                                ' Each fallback account is checked for existence once per run;
                                ' lstAccountsWithoutBookingRule remembers the accounts already
                                ' checked.
                                If Not lstAccountsWithoutBookingRule.Contains(nAccount) Then
                                    If Not oDataBlock.GetDataEngine().CheckIDExists(New clRowIdentifier(MakeText(nAccount), oComp.Key, xtbl.BT.Table)) Then
                                        If IsEmpty(strProvType) Then
                                            Throw New MimevelException(_TF("Der Buchungschlüssel {0} für die Firma {1} existiert nicht. Der Buchungschlüssel wurde autogeneriert, da der Provisionstyp leer ist. Dieser wird normal im Provisionsscript gesetzt.", nAccount, oComp.Key))
                                        Else
                                            Throw New MimevelException(_TF("Der Buchungschlüssel {0} für die Firma {1} existiert nicht. Der Buchungschlüssel wurde autogenieriert, da für den Provisionstyp {2} keine Verbuchungsvorschrift hinterlegt ist.", nAccount, oComp.Key, strProvType))
                                        End If
                                    End If
                                    lstAccountsWithoutBookingRule.Add(nAccount)
                                End If

                                .Account = nAccount
                                .ContraAccount = oComp.CompKontoProvPayOut
                            Else
                                ' More than one matching rule is an error; exactly one rule
                                ' supplies both accounts.
                                If lstTransactionRules.Count > 1 Then
                                    Throw New MimevelException(_TF("Zu viele Verbuchungsvorschriften ({0}) für den Provisionstyp {1}.", lstTransactionRules.Count, strProvType))
                                End If

                                Dim oRule As clFondsTransactionRule = lstTransactionRules(0)

                                .Account = oRule.Account
                                .ContraAccount = oRule.ContraAccount
                            End If

                            Dim oBulk = New clRowObjectsBulk

                            ' Only with a due date is an open item looked at; the item type is
                            ' cached per owner, account and contra account, including a Nothing
                            ' result, so each combination is queried once.
                            If dDueDate.HasValue Then
                                Dim oOposType As clFondsTransactionType
                                Dim strDictKey As String

                                strDictKey = String.Format("{0}_{1}_{2}", .Owner, .Account.Value, .ContraAccount.Value)
                                If Not dictOposTypes.ContainsKey(strDictKey) Then
                                    dictOposTypes(strDictKey) = .GetOposType(oDataBlock)
                                End If
                                oOposType = dictOposTypes(strDictKey)
                                If Not oOposType Is Nothing Then
                                    Dim oOpos As clOpos = .GetOpos(oDataBlock)

                                    If oOpos IsNot Nothing Then
                                        oOpos.DueDate = dDueDate
                                        oOpos.SaveBulk(oBulk)
                                    End If
                                End If
                            End If

                            ' The transaction and the due-dated open item, when there is one, go
                            ' into one bulk save.
                            .SaveBulk(oBulk)
                            oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)

                            ' The update stamps 34360 with the new transaction key and sets 34900,
                            ' matching the group's keys, an empty or null 34360 and the rows of
                            ' arrPBs.
                            oSQLUpdate = New clSQLQuery(oDataBlock)
                            oSQLUpdate.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                            oSQLUpdate.AddSimpleWhereClause("34650", oAccountingTarget.TargetID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            oSQLUpdate.AddSimpleWhereClause("34003", .DocumentDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            oSQLUpdate.AddSimpleWhereClause("34623", strCarerCompany, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            oSQLUpdate.AddSimpleWhereClause("34360", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                            oSQLUpdate.AddSimpleWhereClause("34360", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                            oSQLUpdate.AddSimpleWhereClause("34005", obj4Trans(lRow, 2), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            oSQLUpdate.AddSimpleWhereClause("34009", obj4Trans(lRow, 6), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            ' An empty provision type has to match both '' and NULL in 34633;
                            ' otherwise the type is matched exactly.
                            If IsEmpty(strProvType) Then
                                oSQLUpdate.AddSimpleWhereClause("34633", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                                oSQLUpdate.AddSimpleWhereClause("34633", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                            Else
                                oSQLUpdate.AddSimpleWhereClause("34633", strProvType, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            End If
                            oSQLUpdate.AddSimpleWhereClause("34000", arrPBs.Select(Function(riPB) riPB.Key).ToArray(), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            oSQLUpdate.AddFieldAndValue("34360", .Key, clSQLQuery.enExpressionType.NormalField)
                            oSQLUpdate.AddFieldAndValue("34900", True, clSQLQuery.enExpressionType.NormalField)
                            Dim nUpdates As Integer = -1

                            oDataBlock.GetDataEngine().ExecLayer.Execute(oSQLUpdate.SQL, True, -1, True, nUpdates)
                            oDataBlock.GetDataEngine().EmptyCache("34")
                            ' Committed only if exactly the group's rows were stamped; for example
                            ' a count of 5 with 4 updates means one row was booked meanwhile, so
                            ' the whole group is rolled back and its 5 rows are counted as failed.
                            If nProvCount = nUpdates Then
                                oDataBlock.GetDataEngine().ExecLayer.CommitTrans()
                                nCountProv += nProvCount
                                dSumProv += .Value.Value
                            Else
                                nCountFailed += nProvCount
                                oDataBlock.GetDataEngine().ExecLayer.RollbackTrans()
                            End If
                        End With

                    End If
                Next

                ' The set is stored only when the loop finished without an exception, with the
                ' count and sum of committed groups and the current calculation term.
                If oComp IsNot Nothing Then
                    With clFondsTransactionSet.StoreTransactionSet(oDataBlock, nTransactionSetNumber, clFondsTransactionSet.enTransactionSetType.enProvision, oComp.Key, nCountProv, dSumProv, -1, 0D, strName, Nothing)
                        .CalcTerm = CurrentCalcTerm.Term
                        .Save(oDataBlock)
                    End With
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction still open when an exception leaves the loop; groups
            ' committed before it stay booked.
            oDataBlock.GetDataEngine().ExecLayer.RollbackTransIfTransRunning()
            dictOposTypes.Clear()
            dictOposTypes = Nothing
            lstAccountsWithoutBookingRule.Clear()
            lstAccountsWithoutBookingRule = Nothing
        End Try

        ' Failed groups do not stop the run; they are reported once at the end, and the set number
        ' is returned anyway.
        If nCountFailed > 0 Then
            Dim strMsg As String = String.Empty
            If nCountFailed = 1 Then
                strMsg = _T("Der Provisionswert konnte nicht gebucht werden, da bei mindestens einem Wert inzwischen eine Buchung hinterlegt wurde.", Nothing)
            Else
                strMsg = _TF("Es konnten für {0} Provisionswerte keine Buchungen erstellt werden, da pro Vermittler bei mindestens einem Wert inzwischen eine Buchung hinterlegt wurde.", nCountFailed)
            End If
            ShowHint(strMsg)
        End If

        Return nTransactionSetNumber

    End Function

    ''' <summary>
    ''' Runs the company's cost procedure for each carer sum that belongs to nTransactionNr (-1
    ''' means all) and saves the resulting transactions in batches. Returns 0, or -1 as soon as one
    ''' run of RunProvCostCalculation returns a non-zero value.
    ''' </summary>
    Public Function CalcProvisionCosts(ByVal oDataBlock As clDataBlock, ByVal strProcedureName As String, ByVal oCompany As clCompany, ByVal oList As clCarerSumList,
                                       ByVal oCalcterm As clCalcTerms, ByVal nTransactionNr As Integer) As Integer

        ' Without a cost procedure nothing runs and 0 is returned.
        If String.IsNullOrEmpty(oCompany.CompCostProcedure) Then Return 0

        Dim lstCarerTransactionCache As New List(Of clCarerTransaction)
        Dim clCache As New List(Of clAccountingTransaction)
        Dim oVBA As clVBA
        Dim oCarer As clCarer

        oVBA = New clVBA(oDataBlock, "mdProvision:CalcProvisionCosts")
        For Each oCarerSum In oList

            oCarer = New clCarer(oDataBlock, oCarerSum.Carer.Key)

            If nTransactionNr = -1 OrElse oCarerSum.TransactionNrs.Contains(nTransactionNr) Then

                If Settings.DBProps.UseNewProvBookingSystem.Value Then
                    Dim oCAccTrans = oCarerSum.GetAccountingTransactions(oDataBlock)

                    ' The new booking system works on accounting transactions, the old one on
                    ' carer transactions; each result is collected in its own cache.
                    If RunProvCostCalculation(oCompany.CompCostProcedure, strProcedureName, oCarer, oCAccTrans, oCarerSum, oCalcterm.LastDate, oVBA, oDataBlock) = 0 Then
                        If Not oCAccTrans.IsEmpty Then
                            clCache.AddRange(oCAccTrans)
                        End If
                    Else
                        ' Returning here leaves the entries still in the caches unsaved; batches
                        ' flushed earlier stay saved.
                        Return -1
                    End If
                Else
                    Dim oCPreps = oCarerSum.GetTransactions(oDataBlock)

                    If RunProvCostCalculation(oCompany.CompCostProcedure, strProcedureName, oCarer, oCPreps, oCarerSum, oCalcterm.LastDate, oVBA, oDataBlock) = 0 Then
                        If Not oCPreps.IsEmpty Then
                            lstCarerTransactionCache.AddRange(oCPreps)
                        End If
                    Else
                        Return -1
                    End If
                End If

                ' A cache is flushed once it holds more than 250 entries.
                If lstCarerTransactionCache.Count > 250 Then
                    DumpTransactions(oDataBlock, lstCarerTransactionCache, nTransactionNr)
                End If

                If clCache.Count > 250 Then
                    DumpTransactions(oDataBlock, clCache, nTransactionNr)
                End If
            End If
        Next

        ' Final flush of whatever is left in either cache.
        DumpTransactions(oDataBlock, lstCarerTransactionCache, nTransactionNr)
        DumpTransactions(oDataBlock, clCache, nTransactionNr)

        Return 0
    End Function

    ''' <summary>
    ''' Saves cached carer transactions: a TransactionNr of 0 is replaced by nTransactionNr; an
    ''' entry with an ID is saved only if its row still exists, and an entry without an ID always.
    ''' The cache is cleared afterwards.
    ''' </summary>
    Private Sub DumpTransactions(ByVal oDataBlock As clDataBlock, ByVal oCache As List(Of clCarerTransaction), ByVal nTransactionNr As Integer)
        For Each oPrep In oCache
            If oPrep.TransactionNr = 0 Then
                oPrep.TransactionNr = nTransactionNr
            End If
            If String.IsNullOrEmpty(oPrep.TransactionID) OrElse oDataBlock.GetDataEngine().CheckIDExists(oPrep.Row.Identifier) Then
                oPrep.Save()
            End If
        Next
        oCache.Clear()
    End Sub

    Private Sub DumpTransactions(ByVal oDataBlock As clDataBlock, ByVal oCache As List(Of clAccountingTransaction), ByVal nTransactionNr As Integer)
        For Each oCTrans In oCache
            ' A set number is filled in only where none is stored or 0 is stored.
            If oCTrans.Transaction.HasValue AndAlso (Not oCTrans.Transaction.Value = 0) Then
            Else
                oCTrans.Transaction = nTransactionNr
            End If
            If oCTrans.Transaction.HasValue OrElse oDataBlock.GetDataEngine().CheckIDExists(oCTrans.Row.Identifier) Then
                oCTrans.Save()
            End If
        Next
        oCache.Clear()
    End Sub

    Private Enum enProvQueryType
        enPersonal
        enStufenMitHistorie
        enStufen
    End Enum

    ''' <summary>
    ''' Mass action for provisions: passes 200 and the ProvCalcMaxThreads setting to the base class,
    ''' and builds one clProvMassActionRunner per runner number.
    ''' </summary>
    Public Class clProvMassAction
        Inherits clMassAction(Of clProvMassActionRunner.ProvRunnerData)

        Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal oList As IEnumerable(Of clRowIdentifier), ByVal oAdditionalInfos As clProvMassActionRunner.ProvRunnerData, ByVal bTestMode As Boolean)
            MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, bTestMode, 200, Settings.DBProps.ProvCalcMaxThreads.Value, Nothing)
        End Sub

        ''' <summary>
        ''' Every runner receives the same ProvRunnerData object.
        ''' </summary>
        Public Overrides Function RunnerFactory(ByVal lNumber As Integer, ByVal oSetIDs() As clRowIdentifier) As clMassActionGeneric(Of clRowIdentifier, clProvMassActionRunner.ProvRunnerData).clMassActionRunner
            Return New clProvMassActionRunner(Me, Me.AdditionalInfos, lNumber)
        End Function
    End Class

    ''' <summary>
    ''' Works through contracts for one mass action; the calculation mode in ProvRunnerData decides
    ''' whether a contract gets target provisions saved, temporary provision transactions, or a
    ''' refresh of its existing provisions.
    ''' </summary>
    Public Class clProvMassActionRunner
        Inherits clMassActionGeneric(Of clRowIdentifier, clProvMassActionRunner.ProvRunnerData).clMassActionRunner

        Public Enum enCalcMode
            enTempProv
            enInsertProv
            enUpdateExistingProv
        End Enum

        ''' <summary>
        ''' Per-runner cache of assembled script source, keyed by provision type; one runner loads
        ''' each type's code and includes once.
        ''' </summary>
        Private moProvScriptCode As New Dictionary(Of String, String)
        Private moAddInfo As ProvRunnerData

        Public Sub New(ByVal oMassAction As clProvMassAction, ByVal oAdditionalInfos As ProvRunnerData, ByVal lNumber As Integer)
            MyBase.New(oMassAction, lNumber, False, Nothing)
            moAddInfo = oAdditionalInfos
        End Sub

        Public Overrides Function WorkItem(ByVal oItem As clRowIdentifier) As Object
            Select Case moAddInfo.Type

                Case enCalcMode.enInsertProv
                    Return PreCalculation(oItem)

                Case enCalcMode.enTempProv
                    Return ProvCalculation(oItem)

                Case enCalcMode.enUpdateExistingProv
                    UpdatePreCalculation(oItem)
                    Return Nothing

                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Loads all of the contract's provisions without limits and replaces them with freshly
        ''' derived target provisions; a non-zero result sets Done on the runner.
        ''' </summary>
        Private Function PreCalculation(ByVal oRI As clRowIdentifier) As clMyProvCollection
            Dim oProvs As clMyProvCollection = Nothing
            Dim oContract As clContract

            oContract = New clContract(Datablock, oRI)
            oProvs = oContract.GetProv(Nothing, Nothing)
            If UpdateProvisionSingleContract(oProvs, oContract, Nothing) <> 0 Then
                Me.Done = True
            End If
            Return oProvs
        End Function

        ''' <summary>
        ''' Refreshes the contract's provisions within the paying-company and provision-type limits,
        ''' one split group at a time, so each group is limited to its own provision type.
        ''' </summary>
        Private Sub UpdatePreCalculation(ByVal oRI As clRowIdentifier)

            Dim oContract As clContract

            oContract = New clContract(Datablock, oRI)
            For Each oProvList In oContract.GetProv(moAddInfo.LimitZahlfirmen, moAddInfo.LimitProvTypes).GetSplittedCollections(True)
                Dim strProvType As String

                strProvType = oProvList(0).ProvType 'da gehen wir davon aus, dass alle Prov in der Liste den gleichen ProvType haben
                If UpdateProvisionSingleContract(oProvList, oContract, strProvType) <> 0 Then
                    Me.Done = True
                End If
            Next

        End Sub

        ''' <summary>
        ''' For one contract: refreshes the provisions of each provision type where field 33801 asks
        ''' for it, runs that type's calculation script and collects the transactions. In test mode
        ''' they are returned; otherwise they are saved to temp only when no group failed, and
        ''' Nothing is returned.
        ''' </summary>
        Private Function ProvCalculation(ByVal oItem As clRowIdentifier) As List(Of clProvTransaction)
            Dim lstTempProv As New List(Of clProvTransaction)
            Dim oProvTransColl As clMyCollection(Of clProvTransaction)
            Dim oProvision2Delete As clMyProvCollection
            Dim dictProvSoll As New Dictionary(Of String, Boolean)
            Dim oSQL As New clSQLQuery(Datablock)
            Dim oContract As clContract
            Dim bError As Boolean

            oContract = New clContract(Datablock, oItem.Key, oItem.Owner)
            oProvision2Delete = oContract.GetProv(moAddInfo.LimitZahlfirmen, moAddInfo.LimitProvTypes)

            bError = False
            For Each oProvList In oProvision2Delete.GetSplittedCollections(True)
                Dim strType As String

                strType = oProvList(0).ProvType
                ' The 33801 flag is read once per provision type within this contract, since the
                ' dictionary is local to the call.
                If Not dictProvSoll.ContainsKey(strType) Then
                    dictProvSoll.Add(strType, MakeBool(Datablock.GetDom("33801", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"33000", strType}}), Nothing)))
                End If

                Try
                    ' The refresh runs before the calculation, so the script sees provisions
                    ' matching the current target values.
                    If dictProvSoll(strType) Then
                        UpdateProvisionSingleContract(oProvList, oContract, strType)
                    End If
                Catch ex As Exception
                    ShowError(ex, _TF("Fehler bei der Aktualisierung der Provisionen {0}", oItem.Key), True)
                    bError = True
                    Exit For
                End Try

                oProvTransColl = New clMyCollection(Of clProvTransaction)(Datablock)

                Try
                    Dim strScript As String

                    strScript = GetProvCode(oProvList(0).ProvType, Datablock)
                    VBA.SetTraceFunction(oProvList(0).ProvType, "ProvCalculation")
                    ' A non-zero result from the script run, or an exception, stops the loop;
                    ' transactions collected for earlier groups are then not saved.
                    bError = RunProvCalculation(strScript, oProvList, oContract, oProvTransColl, moAddInfo.Stichtag, VBA, Datablock) <> 0
                    If Not bError Then
                        ' Each transaction gets the contract number, and the product name as
                        ' owner, before it is collected.
                        For Each oProvTrans In oProvTransColl.List
                            oProvTrans.VertragsNr = oContract.VertragsNr
                            oProvTrans.Owner = oContract.ProduktName
                            lstTempProv.Add(oProvTrans)
                        Next
                    Else
                        'wenn wir hier nen lokales ErrorHandling machen wollen, dann gehts vorbei am globalen ERRORHandling!!!
                        Exit For
                    End If

                Catch ex As Exception
                    ShowError(ex, _TF("Fehler bei der Provisionsberechnung {0}", oItem.Key), True)
                    bError = True
                    Exit For
                End Try

            Next

            If Me.TestMode Then
                Return lstTempProv
            Else
                If Not bError Then
                    DumpProvision(lstTempProv, Me.Datablock)
                End If
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Returns a provision type's script with all its includes, joined by a line break and two
        ''' blank lines per part; the first call per type builds it and caches it in
        ''' moProvScriptCode.
        ''' </summary>
        Private Function GetProvCode(ByVal strType As String, ByVal oDataBlock As clDataBlock) As String

            Dim strCode As String

            If moProvScriptCode.ContainsKey(strType) Then
                strCode = moProvScriptCode(strType)
            Else
                Dim lstCode As New List(Of String)
                Dim strbCode As New StringBuilder
                Dim enLanguage As mdScriptEngine.enLanguage

                ' enLanguage is only a placeholder here; at depth 1 GetProvCodeSub sets its own
                ' copy from the first loaded source.
                GetProvCodeSub(strType, enLanguage, lstCode, 1, oDataBlock)
                If lstCode.Count > 0 Then
                    For Each strCodePart In lstCode
                        strbCode.AppendLine(strCodePart)
                        strbCode.AppendLine()
                        strbCode.AppendLine()
                    Next
                End If
                If Not moProvScriptCode.ContainsKey(strType) Then
                    moProvScriptCode.Add(strType, strbCode.ToString)
                End If
                strCode = strbCode.ToString
            End If

            Return strCode

        End Function

        ''' <summary>
        ''' Loads the decoded source from field 33001 for type strType, adds it to oCode, then
        ''' follows each include line depth-first, so a module always comes before its includes.
        ''' Depths 1 to 9 are loaded, which also ends include cycles.
        ''' </summary>
        Private Sub GetProvCodeSub(ByVal strType As String, ByVal Language As mdScriptEngine.enLanguage, ByVal oCode As List(Of String), ByVal ldepth As Integer, ByVal oDataBlock As clDataBlock)
            If ldepth < 10 Then
                Dim strIncluded As String
                Dim oSql As New clSQLQuery(oDataBlock)
                Dim nPos As Integer

                oSql.AddField(FieldMap("33001"))
                oSql.AddSimpleWhereClause(FieldMap("33000"), strType, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                ' GetStrFromQuery returns one value; the source is stored encoded and is decoded
                ' before use.
                strIncluded = mdDeEncode.Decode(oDataBlock.DataEngine.GetStrFromQuery(oSql, False, Nothing))
                oCode.Add(strIncluded)
                Dim enInclude As mdScriptEngine.enLanguage = clScriptManager.GetLanguageBySource(strIncluded)
                ' The first module fixes the language; an include in another language throws,
                ' since all parts are joined into one script.
                If ldepth = 1 Then
                    Language = enInclude
                ElseIf Language <> enInclude Then
                    'Fehlermeldung
                    Throw New MimevelException("Fehler: Unterschiedliche Scriptsprache beim Nachladen des Moduls " & strType & " entdeckt!" & vbCrLf _
                                                & "Es können nur Module mit identischer Scriptsprache included werden.")
                End If
                ' The search ignores case; each hit up to the next carriage return (or the end of
                ' the text) names one module.
                nPos = InStr(1, strIncluded, "'#include", CompareMethod.Text)
                While nPos > 0
                    Dim nPos2 As Integer

                    nPos2 = InStr(nPos, strIncluded, vbCr)
                    If nPos2 = 0 Then
                        nPos2 = Len(strIncluded) + 1
                    End If

                    ' Len("'#include") is 9; for "'#include Helpers" followed by vbCr the text
                    ' after those 9 characters, " Helpers", is trimmed to "Helpers".
                    strType = Trim(MakeText(Mid(strIncluded, nPos + Len("'#include"), nPos2 - nPos - Len("'#include"))))

                    GetProvCodeSub(strType, Language, oCode, ldepth + 1, oDataBlock)
                    ' The next search starts one character after the current hit, so includes are
                    ' followed in text order.
                    nPos = InStr(nPos + 1, strIncluded, "'#include", CompareMethod.Text)
                End While
            End If
        End Sub

        ''' <summary>
        ''' Replaces the contract's provisions in oProvs with the target provisions its scripts
        ''' accept. IDs not produced again are zeroed and marked old. Returns 1 when a script raises
        ''' a script error; all other exceptions are shown and 0 is returned.
        ''' </summary>
        Private Function UpdateProvisionSingleContract(ByVal oProvs As clMyProvCollection, ByVal oContract As clContract, ByVal strLimitProvType As String) As Integer

            Try
                ' Snapshot of the current IDs; every ID produced again is removed from it, and
                ' what remains is zeroed at the end.
                Dim arrID2Delete As List(Of clRowIdentifier) = oProvs.GetIDs
                Dim oSollProv As clSollProv
                Dim oProvShaper As clProvShaper

                oProvs.List.Clear()
                ' Target provisions for the contract's owner, carer, product and tariff, grouped
                ' by provision type and limited to strLimitProvType when one is given.
                oSollProv = clSollProv.GetNewSollProv(Me.Datablock, oContract.BeOwner, oContract.BetreuerNr, oContract.ProduktName, oContract.Tarif, strLimitProvType)

                ' One shaper is shared by all provision types of this contract.
                oProvShaper = New clProvShaper(Datablock, Me)

                For Each kvpSollProv In oSollProv
                    Dim oProvScript As BaseScript
                    Dim oProvCol As clMyProvCollection
                    Dim strScript As String

                    strScript = GetProvCode(kvpSollProv.Key, Datablock)
                    ' The source is compiled into a script instance; Nothing means no class came
                    ' out of it and ends with an exception.
                    oProvScript = ScriptManager.GetScriptInstance(Datablock, strScript, "mdScripting.ExecuteCalculationScript:" & kvpSollProv.Key, Nothing)

                    If oProvScript Is Nothing Then
                        Throw New MimevelException("ProvCode 33/" & kvpSollProv.Key & " did not result in a compiled class")
                    End If

                    ' These names are the objects the script code works with; oProvisionListe is
                    ' refilled for each branch below.
                    oProvScript.AddObject("oShaper", oProvShaper)
                    oProvScript.AddObject("oVertrag", oContract)
                    oProvScript.AddObject("VB", VBA)

                    oProvCol = New clMyProvCollection(Me.Datablock)

                    oProvScript.AddObject("oProvisionListe", oProvCol)

                    Dim colProvShapeDate As Object

                    Try
                        Dim dProvShapeDate As Date

                        ' GetProvShaperDate decides the time cut: Nothing keeps all periods,
                        ' MinValue skips this provision type, any other date keeps only the
                        ' entries valid on it.
                        colProvShapeDate = oProvScript.Run("GetProvShaperDate")
                        If colProvShapeDate Is Nothing Then
                            dProvShapeDate = Date.MaxValue
                        Else
                            dProvShapeDate = MakeDate(colProvShapeDate, Nothing)
                        End If
                        If dProvShapeDate = Date.MinValue Then
                            Continue For
                        End If
                        If dProvShapeDate < Date.MaxValue Then
                            kvpSollProv.Value.ProvShape(dProvShapeDate)
                        End If
                    Catch ex As mdScriptEngine.clScriptException
                        ShowScriptError(Datablock, strScript, ex, "33\" & kvpSollProv.Key)
                        Return 1
                    End Try

                    ' Each branch holds a root provision followed by its upline entries;
                    ' PreCalculation works on that branch as oProvisionListe.
                    For Each oProvList In kvpSollProv.Value.FillSollProv(Datablock)

                        'Precalculation
                        VBA.SetTraceFunction(oProvList(0).ProvType, "PreCalculation")
                        oProvCol.List.Clear()
                        oProvCol.AddRange(oProvList)

                        Try
                            oProvScript.Run("PreCalculation")
                        Catch ex As mdScriptEngine.clScriptException
                            ShowScriptError(Datablock, strScript, ex, "33\" & kvpSollProv.Key)
                            Return 1
                        End Try

                        ' Only entries the script marked OK are kept; lID is cleared first so the
                        ' entry is looked up again or saved as new.
                        For Each oProv In oProvCol.List
                            If oProv.OK Then
                                Dim sSavedID As String = ""
                                oProv.lID = ""

                                ' Test mode writes nothing: an existing matching provision lends
                                ' its key and owner so the deletion list can still be reduced.
                                If Me.TestMode Then
                                    Dim riPath As clRowIdentifier

                                    riPath = oProv.CheckForExistingProv()

                                    If Not riPath Is Nothing Then
                                        sSavedID = riPath.Key
                                        oProv.lID = riPath.Key
                                        oProv.Owner = riPath.Owner
                                    End If

                                Else
                                    sSavedID = oProv.Save(True)
                                End If

                                Dim lSoll2DelPos As Integer

                                ' A saved entry whose ID was in the snapshot is no longer a
                                ' leftover.
                                lSoll2DelPos = arrID2Delete.FindIndex(Function(x) x.Key = sSavedID)

                                If lSoll2DelPos >= 0 Then
                                    arrID2Delete.RemoveAt(lSoll2DelPos)
                                End If
                                oProvs.Add(oProv)

                            End If
                        Next

                    Next
                Next

                'dann müßten mehrere Provisionen übrig bleiben, die wir auf Null setzen müssen
                If arrID2Delete.Count > 0 Then
                    Dim lProv As Integer

                    ' Leftovers are numbered from 10 plus the kept count divided by 100 with
                    ' integer division; with 250 kept entries they get 12, 13, 14 and so on.
                    lProv = 10 + oProvs.Count \ 100
                    For Each ID2Delete In arrID2Delete
                        Dim oProv As clProvision

                        ' Leftover provisions are reloaded from their rows, their values set to 0,
                        ' marked old and OK, saved outside test mode, and added to oProvs as well.
                        oProv = New clProvision(Me.Datablock, Me.Datablock.GetRow(ID2Delete, False, False))
                        oProv.CalcValue = 0
                        oProv.PayValue = 0
                        oProv.StornoValue = 0
                        oProv.Reihenfolge = lProv
                        oProv.OldProv = True
                        oProv.OK = True
                        If Not Me.TestMode Then
                            oProv.Save(False)
                        End If
                        lProv += 1
                        oProvs.Add(oProv)
                    Next
                End If

                Return 0
            Catch ex As Exception
                ShowError(ex, Nothing, True)
            End Try

            Return 0
        End Function

        ''' <summary>
        ''' Settings shared by all runners of one run: the calculation mode, the reference date and
        ''' the optional paying-company and provision-type limits.
        ''' </summary>
        Public Class ProvRunnerData
            Public Type As enCalcMode
            Public Stichtag As Date
            Public LimitZahlfirmen() As String
            Public LimitProvTypes() As String
        End Class

    End Class

    ''' <summary>
    ''' Target provisions of one carer for one product and tariff, keyed by provision type; each
    ''' value holds that type's entries in row order. The Idx constants are column positions in the
    ''' rows of dbo.SollProvision, and Idx_CoreSollProv_Max is the last of them.
    ''' </summary>
    Public Class clSollProv
        Inherits Dictionary(Of String, clSollProvSingleModell)

        Private Const Idx_QueryType As Integer = 0
        Private Const Idx_Tbl As Integer = 1
        Private Const Idx_Produkt As Integer = 2
        Private Const Idx_Tarif As Integer = 3

        Private Const Idx_PS_Produkt As Integer = 4
        Private Const Idx_PS_Tarif As Integer = 5
        Private Const Idx_PS_BeNr As Integer = 6
        Private Const Idx_PS_StrukturBeNr As Integer = 7
        Private Const Idx_PS_ID As Integer = 8
        Private Const Idx_DP_ID As Integer = 9
        Private Const Idx_KH_ID As Integer = 10
        Private Const Idx_PS_AbwBeNr As Integer = 11
        Private Const Idx_PS_CalcValue As Integer = 12
        Private Const Idx_PS_CalcUnit As Integer = 13
        Private Const Idx_PS_PayValue As Integer = 14
        Private Const Idx_PS_PayUnit As Integer = 15
        Private Const Idx_PS_StornoValue As Integer = 16
        Private Const Idx_PS_StornoUnit As Integer = 17
        Private Const Idx_PS_ProvType As Integer = 18
        Private Const Idx_PS_ZahlFirma As Integer = 19
        Private Const Idx_PS_ValidFrom As Integer = 20
        Private Const Idx_PS_ValidUntil As Integer = 21
        Private Const Idx_DP_KarriereStufe As Integer = 22
        Private Const Idx_BE_Status As Integer = 23
        Private Const Idx_PS_FixProv As Integer = 24

        Private Const Idx_CoreSollProv_Max As Integer = 24

        ''' <summary>
        ''' Target provisions over the full date range, from Date.MinValue to Date.MaxValue, so no
        ''' entry is cut by time.
        ''' </summary>
        Public Shared Function GetNewSollProv(ByVal oDataBlock As clDataBlock, ByVal strOwner As String, ByVal strBeNr As String, ByVal strProduktName As String,
                                              ByVal strTarif As String, ByVal strLimitProvType As String) As clSollProv
            Return QuerySollProvision(oDataBlock, strOwner, strBeNr, strProduktName, strTarif, strLimitProvType, Date.MinValue, Date.MaxValue)
        End Function

        ''' <summary>
        ''' Fills Tree with one provision per carer valid on dDate, keyed by carer number, and links
        ''' each node into the DownlineBetreuer of its structure carer. With strProvType set, a node
        ''' is the carer's first target provision of that type; otherwise it is a bare provision
        ''' with the carer data.
        ''' </summary>
        Public Shared Sub FillSollProvTree(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal Tree As Dictionary(Of String, clProvision),
                                           ByVal strProvType As String, ByVal dDate As Date, ByVal strProduct As String, ByVal strTarif As String)

            ' Career history overrides the structure carer and career level of the carer table
            ' when a history row is valid on the date; carers without history rows are kept too.
            Dim oTBetreuer As DataTable = oDataBlock.GetDataEngine().GetDataTableFromQuery(
                    "SELECT BE_BeNr, BE_StrukturBeNr = COALESCE(KH_StrukturBeNr, BE_StrukturBeNr), BE_Karriere = COALESCE(KH_Karriere, BE_Karriere), BE_Status, BE_Owner, KH_ID" & vbCrLf &
                    "FROM Agentur_BE_Betreuer " & vbCrLf &
                    "LEFT JOIN Agentur_KH_KarriereHistorie ON KH_BeNr = BE_BeNr AND KH_Owner = BE_Owner" & vbCrLf &
                    "WHERE KH_ID IS NULL OR @Stichtag BETWEEN IsNull(KH_ValidFrom, '19000101') AND IsNull(KH_ValidUntil, '20991231')" & vbCrLf &
                    "ORDER BY BE_BeNr, BE_Owner",
                    True, New DbParameter() {mdGlobals.DBLayer.NewParameter("Stichtag", dDate)}, -1)

            Dim lCounter As Integer = 0
            ' Progress moves in about 100 steps: with 1000 carers the step is 10 and every tenth
            ' row increments; with fewer than 100 carers the step is 0 and there are no
            ' increments.
            Dim oProgressStep As Integer = oTBetreuer.Rows.Count \ 100
            Dim oProv As clProvision
            Dim oSollProv As clSollProv

            Tree.Clear()
            oProgress.ProgressMax = 100

            For Each oRow As DataRow In oTBetreuer.Rows
                oProv = Nothing
                If oProgressStep > 0 AndAlso lCounter Mod oProgressStep = 0 Then
                    oProgress.Increment(1, Nothing)
                End If
                lCounter += 1

                If Not String.IsNullOrEmpty(strProvType) Then
                    oSollProv = QuerySollProvision(oDataBlock, MakeText(oRow(4)), MakeText(oRow(0)), strProduct, strTarif, strProvType, dDate, dDate)
                    If oSollProv.ContainsKey(strProvType) Then
                        oProv = oSollProv(strProvType)(0)
                    End If
                End If
                If oProv Is Nothing Then
                    oProv = New clProvision(oDataBlock) With {
                        .BetreuerNr = MakeText(oRow(0)),
                        .StrukturBetreuerNr = MakeText(oRow(1)),
                        .KarriereStufe = MakeInt(oRow(2)),
                        .BetreuerStatus = MakeInt(oRow(3))
                    }
                End If

                ' A carer number already in Tree makes Add throw; the error is shown and the fill
                ' stops, leaving a partial tree without links.
                Try
                    Tree.Add(oProv.BetreuerNr, oProv)
                Catch ex As Exception
                    ShowError(ex, _TF("Fehler im Struktur-Baum: Der Vertriebspartner {0} kann nicht eingefügt werden!" & vbCrLf &
                                      "(Evtl. Karriere-Stufe zum {1} nicht eindeutig)", oProv.BetreuerNr, Format(dDate, "dd.MM.yyyy", Nothing)), True)
                    Exit Sub
                End Try
            Next

            Dim strError As String = String.Empty
            Dim dictIsolatedProv As New Dictionary(Of String, clProvision)

            ' Carers whose structure carer is themselves are roots and are not linked.
            For Each oIfPath In Tree.Values
                If Not oIfPath.BetreuerNr = oIfPath.StrukturBetreuerNr Then
                    If Tree.ContainsKey(oIfPath.StrukturBetreuerNr) Then
                        Tree(oIfPath.StrukturBetreuerNr).DownlineBetreuer.Add(oIfPath, oIfPath.BetreuerNr, Nothing, Nothing)
                    Else
                        ' A missing structure carer gets one placeholder node that collects all
                        ' its orphaned children; the error text names each orphan.
                        strError &= vbCrLf & "Der Vertriebspartner " & oIfPath.BetreuerNr & " hat einen unbekannten übergeordneten Vertriebspartner " & oIfPath.StrukturBetreuerNr
                        If dictIsolatedProv.ContainsKey(oIfPath.StrukturBetreuerNr) Then ' mehrere Isolierte im selben Zweig
                            dictIsolatedProv(oIfPath.StrukturBetreuerNr).DownlineBetreuer.Add(oIfPath, oIfPath.BetreuerNr, Nothing, Nothing)
                        Else
                            Dim oIsolPath As New clProvision(oDataBlock)
                            oIsolPath.BetreuerNr = oIfPath.StrukturBetreuerNr
                            oIsolPath.StrukturBetreuerNr = oIfPath.StrukturBetreuerNr
                            oIsolPath.DownlineBetreuer.Add(oIfPath, oIfPath.BetreuerNr, Nothing, Nothing)
                            dictIsolatedProv.Add(oIsolPath.BetreuerNr, oIsolPath)
                        End If
                    End If
                End If
            Next

            ' Placeholders are added only after the loop, since Tree.Values cannot be changed
            ' while being enumerated.
            For Each oIsolPath In dictIsolatedProv.Values
                Tree.Add(oIsolPath.BetreuerNr, oIsolPath)

            Next

            If IsNotEmpty(strError) Then
                ShowError(_TF("Fehler im Struktur-Baum: {0}", strError))
            End If

        End Sub

        ''' <summary>
        ''' Builds the target provisions of one carer from the cached rows of the product and
        ''' tariff, keeping only entries that overlap the requested period and cutting their
        ''' validity to that overlap.
        ''' </summary>
        Private Shared Function QuerySollProvision(
            ByVal oDataBlock As clDataBlock, ByVal strOwner As String, ByVal strBeNr As String, ByVal strProdukt As String, ByVal strTarif As String, ByVal strProvType As String, ByVal dValidFrom As Date, ByVal dValidUntil As Date) As clSollProv

            Dim oSollProv As New clSollProv

            Dim Sollprovision As Dictionary(Of String, List(Of Object())) = QuerySollProvisionCore(oDataBlock, strProdukt, strTarif)

            ' An empty carer number, no result, or a carer without rows gives an empty result.
            If String.IsNullOrEmpty(strBeNr) OrElse Sollprovision Is Nothing OrElse Not Sollprovision.ContainsKey(strBeNr) Then
                Return oSollProv
            End If

            Dim oProvList As clSollProvSingleModell = Nothing
            Dim strLastProvType As String = String.Empty

            For Each oProvEntries In Sollprovision(strBeNr)

                Dim strEntryProvType As String
                Dim dEntryValidFrom As Date
                Dim dEntryValidUntil As Date
                Dim oProvision As clProvision

                ' Entries without a provision type are skipped; a non-empty strProvType keeps only
                ' that type.
                strEntryProvType = MakeText(oProvEntries(Idx_PS_ProvType))
                If String.IsNullOrEmpty(strEntryProvType) Then
                    Continue For
                End If

                If mdTools.IsNotEmpty(strProvType) Then
                    If Not strProvType = strEntryProvType Then
                        Continue For
                    End If
                End If

                'Hier: Daten (Sollprov) überlappen sich mit Suchzeitraum (=Vertragslaufzeit)
                dEntryValidFrom = mdTools.Max(CDate(oProvEntries(Idx_PS_ValidFrom)), dValidFrom)
                ' SpecialMin ignores unset dates, so an unset end of validity yields dValidUntil.
                ' Example: entry 2020-01-01 to 2020-12-31 and period 2020-06-01 to 2021-06-01 give
                ' 2020-06-01 to 2020-12-31; no overlap skips the entry.
                dEntryValidUntil = SpecialMin(CDate(oProvEntries(Idx_PS_ValidUntil)), dValidUntil)
                If dEntryValidFrom <= dEntryValidUntil Then
                    ' A new group starts whenever the type changes; this relies on the source
                    ' ordering by PS_ProvType, since a type appearing again later would be a
                    ' duplicate key.
                    If Not strLastProvType.Equals(strEntryProvType) Then
                        strLastProvType = strEntryProvType
                        oProvList = New clSollProvSingleModell
                        oSollProv.Add(strEntryProvType, oProvList)
                    End If

                    oProvision = New clProvision(oDataBlock)
                    oProvision.lID = ""
                    oProvision.Owner = strOwner
                    oProvision.lIDTable = MakeText(oProvEntries(1))
                    oProvision.lID31 = MakeText(oProvEntries(8))
                    oProvision.lID36 = MakeText(oProvEntries(9))
                    oProvision.lID38 = MakeText(oProvEntries(Idx_KH_ID))
                    oProvision.CalcValue = MakeDouble(oProvEntries(Idx_PS_CalcValue), Nothing)
                    oProvision.CalcUnit = MakeText(oProvEntries(Idx_PS_CalcUnit))
                    oProvision.PayValue = MakeDouble(oProvEntries(Idx_PS_PayValue), Nothing)
                    oProvision.PayUnit = MakeText(oProvEntries(Idx_PS_PayUnit))
                    oProvision.StornoValue = MakeDouble(oProvEntries(Idx_PS_StornoValue), Nothing)
                    oProvision.StornoUnit = MakeText(oProvEntries(Idx_PS_StornoUnit))
                    oProvision.ProvType = strEntryProvType
                    oProvision.ZahlFirma = MakeText(oProvEntries(Idx_PS_ZahlFirma))
                    oProvision.AbwBetreuerNr = MakeText(oProvEntries(Idx_PS_AbwBeNr))
                    ' Literal indexes 1, 7, 8 and 9 used here are the same positions as Idx_Tbl,
                    ' Idx_PS_StrukturBeNr, Idx_PS_ID and Idx_DP_ID; the structure carer is chosen
                    ' by Coalesce from the trimmed column value and the carer's own number.
                    oProvision.StrukturBetreuerNr = Coalesce(Of String)(MakeText(oProvEntries(7)).Trim, strBeNr)
                    oProvision.KarriereStufe = MakeInt(oProvEntries(Idx_DP_KarriereStufe))
                    oProvision.BetreuerStatus = MakeInt(oProvEntries(Idx_BE_Status))
                    oProvision.FixProv = MakeBool(oProvEntries(Idx_PS_FixProv))
                    oProvision.ValidFrom = dEntryValidFrom
                    oProvision.ValidUntil = dEntryValidUntil
                    oProvision.VertragsNr = "" 'Alles was das Geschäft angeht, machen wir für später
                    oProvision.OK = False

                    oProvision.ProduktName = strProdukt
                    oProvision.Tarif = strTarif
                    oProvision.BetreuerNr = strBeNr

                    oProvList.Add(oProvision)

                End If
            Next

            Return oSollProv
        End Function

        ''' <summary>
        ''' Smallest of the given dates, ignoring Nothing (Date's default value); with no usable
        ''' date it returns Date.MaxValue.
        ''' </summary>
        Public Shared Function SpecialMin(ByVal ParamArray v() As Date) As Date

            Dim dMin As Date = Date.MaxValue
            For Each d As Date In v
                If Not d = Nothing Then
                    If d < dMin Then
                        dMin = d
                    End If
                End If
            Next

            Return dMin

        End Function

        ''' <summary>
        ''' Reads every row of dbo.SollProvision for a product and tariff, grouped by the carer
        ''' number column, and caches the grouping in the data engine so later calls for the same
        ''' pair reuse it.
        ''' </summary>
        Private Shared Function QuerySollProvisionCore(
            ByVal oDataBlock As clDataBlock, ByVal strProduktName As String, ByVal strTarif As String) As Dictionary(Of String, List(Of Object()))

            '20        Produkte
            '31        Provisionsstrukturen/Vertrieb
            '36        Provisionsstaffeln
            '38        Karrierehistorie
            Dim strCacheID As String
            Dim objResult As Object
            Dim oSollProv As Dictionary(Of String, List(Of Object()))

            ' The cache key is product and tariff joined by "|", for example "P1|T2".
            strCacheID = strProduktName & "|" & strTarif

            objResult = oDataBlock.GetDataEngine().Cache.GetCacheEntry(strCacheID, 0)

            If objResult IsNot Nothing Then
                Return DirectCast(objResult, Dictionary(Of String, List(Of Object())))
            Else
                oSollProv = New Dictionary(Of String, List(Of Object()))

                Dim params As New List(Of DbParameter)
                params.Add(mdGlobals.DBLayer.NewParameter("@Produkt", MakeText(strProduktName)))
                params.Add(mdGlobals.DBLayer.NewParameter("@Tarif", MakeText(strTarif)))

                ' Rows come ordered by carer and provision type, which QuerySollProvision needs
                ' for its grouping by type.
                Using readSollProv = oDataBlock.ExecLayer.ExecuteDataReader("SELECT * FROM dbo.SollProvision(@Produkt, @Tarif) ORDER BY PS_BeNr, PS_ProvType",
                                                                            params, Nothing, True, True, -1, CommandBehavior.SequentialAccess)

                    If Not (readSollProv Is Nothing) Then
                        If readSollProv.HasRows Then
                            Dim strBeNr As String

                            While readSollProv.Read
                                ' A new array of 25 values per row, since the lists keep
                                ' references; reusing one array would overwrite earlier rows.
                                Dim objData(24) As Object

                                readSollProv.GetValues(objData)
                                strBeNr = objData(Idx_PS_BeNr).ToString
                                If oSollProv.ContainsKey(strBeNr) Then
                                    oSollProv(strBeNr).Add(objData)
                                Else
                                    oSollProv(strBeNr) = New List(Of Object()) From {
                                        objData
                                    }
                                End If

                            End While

                        End If
                    End If

                End Using

                ' The entry is stored with the tags 50, 36, 38 and 31, including an empty result.
                oDataBlock.GetDataEngine().Cache.AddCacheEntry(strCacheID, {"50", "36", "38", "31"}, oSollProv, False, -1)

                Return oSollProv
            End If

        End Function

        ''' <summary>
        ''' One provision type's target provisions for one carer; each entry is a root from which
        ''' FillSollProv follows the structure upline.
        ''' </summary>
        Public Class clSollProvSingleModell
            Inherits List(Of clProvision)

            ''' <summary>
            ''' Returns one branch per root entry: the root first, then its upline entries from
            ''' CalcUpline_Recursive. Each root gets Reihenfolge equal to its position and the
            ''' parent marker "@".
            ''' </summary>
            Public Function FillSollProv(ByVal oDataBlock As clDataBlock) As List(Of List(Of clProvision))
                ' Über diese List(Of clProvSollVorheriger Zweig(Of clProvSoll))) wird die Provision rekursiv aufgebaut, wobei der erste Eintrag der nächsthöhere Prov in der Vertriebsstruktur ist.
                Dim lstResult As New List(Of List(Of clProvision))
                Dim lSort As Integer = 0

                For Each oTreeRoot As clProvision In Me
                    ' lIDSource forms a path: "@|", the table, then the first of lID31, lID38 and
                    ' lID36 that Coalesce picks; upline entries append their own part after a "|".
                    oTreeRoot.lIDSource = "@|" & oTreeRoot.lIDTable & Coalesce(Of String)(oTreeRoot.lID31, oTreeRoot.lID38, oTreeRoot.lID36)
                    oTreeRoot.lIDParent = "@"
                    oTreeRoot.Reihenfolge = lSort
                    Dim oCurrentBranch As New List(Of clProvision)
                    oCurrentBranch.Add(oTreeRoot)
                    lstResult.Add(oCurrentBranch)

                    ' A self-structured root has no upline, so no recursion starts.
                    If Not oTreeRoot.StrukturBetreuerNr = oTreeRoot.BetreuerNr Then
                        ' Rekursion vermeiden: Es ist klar, daß der SollProv oTreeRoot.StrukturBetreuerNr zu sich selbst im Vertrieb den passenden SollProv oTreeRoot.StrukturBetreuerNr hat.
                        CalcUpline_Recursive(oDataBlock, oCurrentBranch, oTreeRoot)
                    End If

                    lSort += 1
                Next

                Return lstResult
            End Function

            ''' <summary>
            ''' Adds the structure carer's target provisions for the same product, tariff, provision
            ''' type and validity window to the branch, recursing further up. Each level raises
            ''' Reihenfolge by 1 and nothing is added once it passes 50, which also ends structure
            ''' cycles.
            ''' </summary>
            Private Sub CalcUpline_Recursive(ByVal oDataBlock As clDataBlock, ByVal oProvCol As List(Of clProvision), ByVal oRootProv As clProvision)
                'Und die eigentliche, rekursive Funktion, die den nächsthöheren Partner und dessen Sollprovisionen ermittelt:
                If oRootProv.Reihenfolge <= 50 Then
                    For Each SollList In clSollProv.QuerySollProvision(oDataBlock, oRootProv.Owner, oRootProv.StrukturBetreuerNr, oRootProv.ProduktName, oRootProv.Tarif, oRootProv.ProvType, oRootProv.ValidFrom, oRootProv.ValidUntil)
                        For Each oSollProv As clProvision In SollList.Value
                            ' The path grows per level, so "@|A" becomes "@|A|B"; lIDParent points
                            ' back to the entry above.
                            oSollProv.lIDSource = oRootProv.lIDSource & "|" & oSollProv.lIDTable & Coalesce(Of String)(oSollProv.lID31, oSollProv.lID38)
                            oSollProv.lIDParent = oRootProv.lIDSource
                            oSollProv.Reihenfolge = oRootProv.Reihenfolge + 1
                            oProvCol.Add(oSollProv)

                            If Not oSollProv.StrukturBetreuerNr = oSollProv.BetreuerNr Then
                                CalcUpline_Recursive(oDataBlock, oProvCol, oSollProv)
                            End If

                        Next
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Keeps only entries valid on dDate and narrows them to that single day; iterating
            ''' from the end lets RemoveAt work without skipping an entry.
            ''' </summary>
            Public Sub ProvShape(ByVal dDate As Date)
                For i As Integer = Me.Count - 1 To 0 Step -1
                    With Me(i)

                        If Between(dDate, .ValidFrom, .ValidUntil) Then
                            .ValidFrom = dDate
                            .ValidUntil = dDate
                        Else
                            Me.RemoveAt(i)
                        End If

                    End With
                Next 'Sortierung ist darüberhinaus zeitliche abfolge
            End Sub

        End Class
    End Class
End Module
