' Rewrites search queries so that each search filter is evaluated through common table expressions
' instead of inline conditions, and guards ad-hoc SQL against writes. Optimize calls
' OptimizeSearch when the setting is on. OptimizeSearch turns every search condition into a
' key/owner subquery, unites subqueries of the same table with UNION, declares them as CTEs,
' left-joins them and replaces the filter with IS NOT NULL tests. Each subquery passes through
' OptimizeProxyFields, which swaps certain computed field expressions for columns of joined
' address tables.
Imports eAgentur
Imports System.Text.RegularExpressions

Namespace Global.garveLin
Public Class clSQLOptimizer


    ''' <summary>
    ''' The SQL is captured first because OptimizeSearch mutates oSQL in place; when optimization is
    ''' off or fails, this captured text is returned.
    ''' </summary>
    Public Shared Function Optimize(oSQL As clSQLQueryNew) As String
        Dim strIN = oSQL.GetSQL()
        If Settings.DBProps.OptimizeSearchQueries.Value = True Then

            If OptimizeSearch(oSQL) Then
                Return oSQL.GetSQL()
            Else
                TraceInfo(_TF("QUERY-OPTIMIZER: Query {0} konnte nicht optimiert werden", strIN))
            End If
        End If
        Return strIN
    End Function

    Private Shared Function OptimizeSearch(oSQL As clSQLQueryNew) As Boolean
        ' Only a named WHERE whose parts are all filters named SEARCH is rewritten; an empty or
        ' unnamed WHERE returns True unchanged. i and first span all filters, so each filter gets
        ' its own CTE prefix and only the first CTE opens with WITH.
        If oSQL.Where.Parts.Count > 0 AndAlso IsNotEmpty(oSQL.Where.Name) Then
            Dim i As Integer = 0
            Dim first = True
            For Each isql In oSQL.Where.Parts
                If TypeOf isql IsNot clSQLQueryNew.clFilter Then Return False
                Dim oFilter = DirectCast(isql, clSQLQueryNew.clFilter)

                If oFilter.Parts.Count = 0 OrElse oFilter.Name <> "SEARCH" Then Return False
                Dim oQueries = New Dictionary(Of String, String)
                Dim oFirstEntry As FieldMap.Entry = Nothing
                Dim oLastQuery As clSQLQueryNew = Nothing
                Dim strKey As String
                For Each oCondition In oFilter.Parts
                    ' An AND-combined filter aborts the rewrite, since uniting per-condition
                    ' subqueries with UNION only matches OR logic.
                    If oFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND Then Return False
                    If TypeOf oCondition Is clSQLQueryNew.clCondition Then
                        Dim oCond = DirectCast(oCondition, clSQLQueryNew.clCondition)
                        ' A query-valued condition is added to the subquery of the preceding
                        ' condition and becomes an extra UNION branch under that table.
                        If TypeOf oCond.Field Is clSQLQueryNew Then

                            oLastQuery.Where.Parts.Add(oCondition)
                        ElseIf TypeOf oCond.Field Is FieldMap.Entry Then
                            oFirstEntry = oCond.Field
                            ' A plain field starts a subquery on its table selecting key and
                            ' owner, matching the CTE's SEARCH_KEY and SEARCH_OWNER columns.
                            oLastQuery = New clSQLQueryNew(oFirstEntry.Table, oSQL.SqlFlags)
                            oLastQuery.Fields.AddRange(New FieldMap.Entry() {oFirstEntry.Table.KeyField, oFirstEntry.Table.OwnerField})

                            ' A proxy field's condition is retargeted to the underlying field,
                            ' whose table is inner-joined so the subquery can filter on it.
                            If oFirstEntry.IsTableProxyField Then
                                oCond.Field = oFirstEntry.ProxyField
                                oLastQuery.From.AddTable(oFirstEntry.ProxyField.Table, JOIN_TYPE.INNER_JOIN)
                                oLastQuery.Where.Parts.Add(oCond)


                            Else
                                oLastQuery.Where.Parts.Add(oCondition)
                            End If

                        Else
                            Return False
                        End If
                    ElseIf TypeOf oCondition Is clSQLQueryNew.clConditionIn Then
                        Dim oCondIn = DirectCast(oCondition, clSQLQueryNew.clConditionIn)
                        ' An IN condition reuses its first value query and adds the owner column
                        ' of the join to the field's table, so it also yields key and owner.
                        oFirstEntry = oCondIn.Field
                        oLastQuery = oCondIn.Values(0)
                        Dim oMeta = oLastQuery.From.Table.GetRelevantJoin(oFirstEntry.Table)
                        oLastQuery.Fields.AddRange(New String() {oMeta.Owner1})
                    Else
                        Return False

                    End If
                    ' Subqueries are grouped by table ID; later ones for the same table are
                    ' prefixed with UNION.
                    If oQueries.ContainsKey(oFirstEntry.TableID) Then
                        oQueries(oFirstEntry.TableID) &= "UNION" & vbNewLine
                    Else
                        oQueries(oFirstEntry.TableID) = ""
                    End If

                    oQueries(oFirstEntry.TableID) &= OptimizeProxyFields(oLastQuery.GetSQL) & vbNewLine
                    ' Clearing the conditions lets a following query-valued condition reuse this
                    ' subquery with only its own condition.
                    oLastQuery.Where.Parts.Clear()


                Next

                ' The CTE name is the filter name, the counter and the table ID.
                strKey = oFilter.Name & Inc(i, 1).ToString
                oFilter.Parts.Clear()
                For Each oQuery In oQueries
                    ' The interpolation leaves {0} for String.Format to fill with the CTE name;
                    ' later CTEs start with a comma to extend the same WITH clause.
                    oSQL.Declaration &= String.Format($"{If(first, "WITH ", ",")} {{0}} (SEARCH_KEY, SEARCH_OWNER) AS (", strKey & oQuery.Key) & vbNewLine
                    first = False
                    oSQL.Declaration &= oQuery.Value & vbNewLine & ")" & vbNewLine & vbNewLine

                    oFilter.Parts.Add(New clSQLQueryNew.clConditionComplex($"{strKey & oQuery.Key}.SEARCH_KEY IS NOT NULL"))

                    ' A row with no match in a CTE gets NULL in that CTE's SEARCH_KEY, which the
                    ' added IS NOT NULL condition tests.
                    oSQL.From.SpecialJoins &= String.Format("LEFT JOIN {0} ON {0}.SEARCH_KEY = {1} AND  {0}.SEARCH_OWNER = {2}", strKey & oQuery.Key, mdGlobals.TableMap(oQuery.Key).KeyField.GetSQL, mdGlobals.TableMap(oQuery.Key).OwnerField.GetSQL) & vbNewLine
                Next



            Next


        End If
        Return True
    End Function

    Private Shared Function OptimizeProxyFields(strSQL As String) As String
        Try
            ' Field 70500 is handled only when the field map has it and the SQL contains its
            ' Parameters expression; exceptions here are swallowed so the second stage still runs.
            If mdGlobals.FieldMap.ContainsKey("70500") Then
                Dim oFld = mdGlobals.FieldMap("70500")

                Dim strParams = oFld.Parameters

                If strSQL.Contains(strParams) Then
                    Dim oTableSplit = New clSQLSplit(strSQL)
                    Dim strRepl = "CALCFIELDOPTIMIZER_70500"
                    ' The alias doubles as a marker: if it already appears, the joins exist and
                    ' are not added again. They are only added when the FROM part contains the
                    ' field's table.
                    If strSQL.Contains(strRepl) = False Then


                        If oTableSplit.SQLFrom.Contains(oFld.Table.SQLTableName) Then


                            oTableSplit.SQLFrom &= vbNewLine & "LEFT OUTER JOIN Agentur_VT_Vertraege AS CALCFIELDOPTIMIZER_70500_VT WITH (NOLOCK) ON CALCFIELDOPTIMIZER_70500_VT.VT_VertragsNr = EV_Key AND CALCFIELDOPTIMIZER_70500_VT.VT_Owner = EV_Owner AND EV_Key IS NOT NULL" & vbNewLine & "INNER JOIN Agentur_KU_Kunden AS CALCFIELDOPTIMIZER_70500_KU WITH (NOLOCK)ON CALCFIELDOPTIMIZER_70500_KU.KU_MgNr = IsNull(VT_MgNr, EV_MgNr) AND CALCFIELDOPTIMIZER_70500_KU.KU_Owner = ISNULL(CALCFIELDOPTIMIZER_70500_VT.VT_t20t10owner, EV_t70t10owner)" & vbNewLine & "INNER JOIN Agentur_AD_Adressen AS CALCFIELDOPTIMIZER_70500 WITH (NOLOCK) ON CALCFIELDOPTIMIZER_70500.AD_ID = KU_AddressID AND CALCFIELDOPTIMIZER_70500.AD_Owner = KU_Owner"
                            strSQL = oTableSplit.SQLOutputString


                        End If
                    End If
                    strSQL = strSQL.Replace(strParams, strRepl & ".AD_Suchname")
                End If
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        ' Each of these two fields' Parameters expression is replaced by a parent field, looked up
        ' by the last five characters of ParametersOriginal and read from an address table joined
        ' under an alias built from both table IDs.
        For Each strCol In {"20930", "10930"}
            Dim oFld = mdGlobals.FieldMap(strCol)
            'First we substitute the Adresstyp with parent Adressen
            Dim strParams = oFld.Parameters
            If strSQL.Contains(strParams) Then
                Dim strOriginalColumn = oFld.ParametersOriginal.Right(5)
                Dim oFldParent = mdGlobals.FieldMap(strOriginalColumn)
                Dim strOrigAdrressTyp = "PROXYOPTIMIZER" & oFld.TableID & oFldParent.TableID
                If strSQL.Contains(strOrigAdrressTyp) = False Then
                    Dim oTableSplit = New clSQLSplit(strSQL)
                    If oTableSplit.SQLFrom.Contains(oFld.Table.SQLTableName) = False Then
                        ' Without the field's table in FROM, no join is added and this field's
                        ' expression stays untouched.
                        Continue For
                    End If
                    oTableSplit.SQLFrom &= vbNewLine & $"INNER JOIN {xtbl.AD.Table.SQLTableName} AS {strOrigAdrressTyp} ON {oFld.Table.GetRelevantJoin(xtbl.AD.Table).SQL(oFld.Table.SQLTableName, strOrigAdrressTyp)}"
                    strSQL = oTableSplit.SQLOutputString
                End If
                strSQL = strSQL.Replace(strParams, oFldParent.GetSQLWithAlias(False, strOrigAdrressTyp, enSqlFlags.None))
            End If
        Next
        Return strSQL
    End Function

    Public Shared Function ToReadonlyQuery(ByVal strSQL As String) As String
        Dim tmp As String = strSQL
        ' Separators become spaces so keywords written before a parenthesis, semicolon, tab or
        ' line break still stand as words.
        tmp = tmp.Replace(";", " ").Replace("(", " ").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")

        ' These keywords reject the query; a match needs whitespace or the start of the text
        ' before the keyword and whitespace after it.
        If New Regex("(\s|^)(executesql|execute|rollback|commit|drop|alter|rename|try)(\s)", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Match(tmp).Success Then
            Return "SELECT error='bad query, should be readonly'"

        End If
        ' Possibly modifying statements run inside a transaction that is rolled back both after
        ' success and in the CATCH block, so their changes do not persist.
        If tmp.ContainsAnyOfCI("create ", "update ", "delete ", "insert ", "truncate ", "enable ", "disable ", "merge ") Then
            Dim strWrap = <sql>
			BEGIN TRY  
				BEGIN TRANSACTION; -- Readonlywrapper

				{0}

				ROLLBACK TRANSACTION; -- Readonlywrapper
			END TRY  
			BEGIN CATCH 			
				ROLLBACK TRANSACTION; -- Readonlywrapper
			END CATCH
			</sql>
            ' The original text, not the normalized copy, goes into the wrapper.
            Return String.Format(strWrap.Value, strSQL)
        End If
        Return strSQL
    End Function
End Class
End Namespace
