' Builds grouped row sets of configuration data for each configuration type, and rewrites owner
' IDs inside script and form code. GetRowSets chooses tables from RowSetConfigTables and passes
' each one to AddRowSets, which runs the query from GetRowSetBaseQuery; the CMS type goes to
' AddCMSRowSets instead. Both loaders call ChangeOwnerInConfigurationRow on every row. They then
' cut the sorted result into lists wherever a grouping key changes, so they depend on the sort
' order their queries set. Module state such as the table collections, mColConfigProducts and
' ConfigurationOwner decides which tables and owners are read.
Imports System.Text.RegularExpressions

Partial Public Module mdConfigurationManagement

#Region "Constants"

#End Region


#Region "Fields"

#End Region


#Region "Methods"

    Friend Function IsCustomOrChangedDefaultLookupListEntry(oLLRow As clRowData) As Boolean
        ' A default entry matches when it has the same table and the same group value. The group
        ' field is LL.Group.
        Dim oDefaultRow As clRowData = GetDefaultLookupListEntries().Find(
                                                                         Function(TestRow)
                                                                             Return oLLRow.Table.TableID = TestRow.Table.TableID AndAlso
                                                                                    TestRow.FieldData(xtbl.LL.Group).Value = oLLRow.FieldData(xtbl.LL.Group).Value
                                                                         End Function)

        ' With no default entry for this table and group, the entry counts as custom.
        If (oDefaultRow Is Nothing) Then Return True

        Dim oDiffRow As clRowData = oDefaultRow.Diff(oLLRow, False, False)

        ' A row that is identical to its default, or differs only in the table's ChangedField, is
        ' an unchanged default.
        If (oDiffRow.Fields.Count = 0) OrElse
        (oDiffRow.Fields.ContainsOnly(oDiffRow.Table.ChangedField)) Then Return False

        ' Returns True only if at least one differing field is not special. For example, a diff of
        ' three fields that are all special gives 3 = 3, so the result is False.
        Return (Not (oDiffRow.Fields.FindAll(Function(oField) oField.IsSpecialField).Count.Equals(oDiffRow.Fields.Count)))
    End Function

    Private Function DefaultLookuplistCount(strLookupGroup As String) As Integer
        ' Counts default entries whose LL.Group value equals the given group; a group with no
        ' defaults gives 0.
        Return GetDefaultLookupListEntries().FindAll(Function(oRow) oRow.FieldData(xtbl.LL.Group).Value = strLookupGroup).Count
    End Function

    Friend Function GetRowSets(oDataBlock As clDataBlock, oConfigType As enConfigType) As List(Of List(Of clRowData))
        Dim colRowSets As New List(Of List(Of clRowData))

        ' enAifConfig adds nothing, so the caller gets an empty list. Each other type takes only
        ' tables that are in its own table collection and whose owner type matches that
        ' configuration type.
        Select Case oConfigType
            Case enConfigType.enAifConfig
                'NOP
            Case enConfigType.enSystemConfig
                For Each kvp As KeyValuePair(Of mdFieldmap.TableMap.Entry, mdFieldmap.TableMap.Entry()) In RowSetConfigTables
                    If mColSystemConfigTables.Contains(kvp.Key) AndAlso
                   kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerSystem Then
                        ' System tables pass Nothing as owners, because AddRowSets adds an owner
                        ' IN condition only for product and mandant owner types.
                        Call AddRowSets(oDataBlock, colRowSets, kvp, Nothing)
                    End If
                Next

            Case enConfigType.enProductConfig
                ' The tracer is disposed at the end of the Using block, so the timing covers the
                ' whole loop.
                Using oTracer = mdTracer.TraceTimed(NameOf(frmConfigurationManagement), "GetRowSets:productrowsets")
                    For Each kvp As KeyValuePair(Of mdFieldmap.TableMap.Entry, mdFieldmap.TableMap.Entry()) In RowSetConfigTables
                        If mColProductConfigTables.Contains(kvp.Key) AndAlso
                       kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                            Call AddRowSets(oDataBlock, colRowSets, kvp, mColConfigProducts.ToArray())
                        End If
                    Next
                End Using

            Case enConfigType.enAccountingConfig
                Using oTracer = mdTracer.TraceTimed(NameOf(frmConfigurationManagement), "GetRowSets:accountingrowsets")
                    For Each kvp As KeyValuePair(Of mdFieldmap.TableMap.Entry, mdFieldmap.TableMap.Entry()) In RowSetConfigTables
                        If (mColAccountingConfigTables.Contains(kvp.Key)) AndAlso
                       (kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant) Then
                            Call AddRowSets(oDataBlock, colRowSets, kvp, mColConfigAccountingMandators.ToArray())
                        End If
                    Next
                End Using

            Case enConfigType.enCMSConfig
                AddCMSRowSets(oDataBlock, colRowSets)
        End Select

        Return colRowSets
    End Function

    ''' <summary>
    ''' Appends one list of rows per owner for product and mandant tables, and one list for the
    ''' whole table otherwise. Splitting works only because GetRowSetBaseQuery sorts by the owner
    ''' field first. For example, rows with owners A, A, B give [A, A] and [B].
    ''' </summary>
    Private Sub AddRowSets(oDataBlock As clDataBlock, colRowSets As List(Of List(Of clRowData)), kvp As KeyValuePair(Of mdFieldmap.TableMap.Entry, mdFieldmap.TableMap.Entry()), arrOwners As String())
        Dim oQuery As clSQLQueryNew = GetRowSetBaseQuery(kvp.Key, kvp.Value)

        If (kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt) Then
            ' Restricts the query to the owners chosen for configuration, passed in as arrOwners.
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(kvp.Key.OwnerField, arrOwners))
        End If

        If kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(kvp.Key.OwnerField, arrOwners))
        End If

        Dim colRowSet As New List(Of clRowData)

        ' An exception during the query or the loop is logged and not rethrown, so rows collected
        ' before the failure are still added below.
        Try
            For Each oRow As clRowData In oQuery.GetHierarchicalRowDataList(oDataBlock)

                ' The Owner compared below is read after this call has run on the row.
                ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)

                ' Rows of any other owner type are never split and end up in a single list.
                If ((kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt) OrElse (kvp.Key.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant)) Then
                    If (colRowSet.Count > 0) AndAlso Not colRowSet.First.Owner = oRow.Owner Then

                        colRowSets.Add(colRowSet)
                        colRowSet = New List(Of clRowData)
                    End If
                End If

                colRowSet.Add(oRow)
            Next
        Catch ex As Exception

            Call mdLogger.LogException("mdConfigmanagement:AddRowSets", ex)

        End Try

        ' Adds the last open list. An empty result adds nothing.
        If (colRowSet.Count > 0) Then colRowSets.Add(colRowSet)
    End Sub

    ''' <summary>
    ''' Selects the main table's fields, then left-joins each subtable and adds its fields. Each
    ''' table's config filters keep rows whose ignore flag is False and, where a version column
    ''' exists, rows with an empty or null version. Some table IDs get extra joins or conditions.
    ''' </summary>
    Friend Function GetRowSetBaseQuery(oTable As mdFieldmap.TableMap.Entry, oSubTables As mdFieldmap.TableMap.Entry()) As clSQLQueryNew
        Dim oQuery As New clSQLQueryNew(enSqlFlags.None)

        oQuery.Fields.AddRange(oTable.Fields)
        oQuery.From.Table = oTable
        ' Owner first, then key: AddRowSets relies on this order to group rows by owner.
        oQuery.Sort.Add(oTable.OwnerField.FieldID, True)
        oQuery.Sort.Add(oTable.KeyField.FieldID, True)

        If (oTable.TableID = "G2") Then
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("G266U"))
        End If

        If (oTable.TableID = "6B") Then
            oQuery.From.AddTable(eAgentur.xtbl.SG.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
            oQuery.Where.AddSimplePart("6D000", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
        End If

        'add config filters
        If (oTable.ContainsConfigIgnoreColumn) Then oQuery.Where.AddSimplePart(oTable.ConfigIgnoreField, False)
        If (oTable.ContainsVersionColumn) Then oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oTable.VersionField))

        ' With no subtables, the query reads only the main table.
        If (oSubTables IsNot Nothing) Then
            For Each oSubTable As mdFieldmap.TableMap.Entry In oSubTables
                ' For this table pair the join uses the join map supplied by the ZI table, not the
                ' default join.
                If (oTable.TableID = "6P") AndAlso (oSubTable.TableID = "G2") Then
                    oQuery.From.AddTable(oSubTable, mdPublicEnums.JOIN_TYPE.LEFT_JOIN,
                                         eAgentur.xtbl.ZI.Table.GetRelevantJoin(oSubTable))
                Else
                    oQuery.From.AddTable(oSubTable, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
                End If

                If (oSubTable.TableID = "G2") Then
                    If (oTable.TableID = "6P") Then
                        ' These conditions go into the G2 join's own filter, not into Where.
                        oQuery.From.Joins("G2").JoinFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("G26G1"))
                        oQuery.From.Joins("G2").JoinFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("G23G1"))
                    End If
                    oQuery.From.Joins("G2").JoinFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("G266U"))
                ElseIf (oSubTable.TableID = "6Q") Then
                    ' This condition goes into Where, so it filters the whole result rather than
                    ' only the joined table.
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6Q620"))
                End If

                oQuery.Fields.AddRange(oSubTable.Fields)
                ' Subtable key sorts are appended after the owner and key sorts, so the main
                ' table's order stays primary.
                oQuery.Sort.Add(oSubTable.KeyField.FieldID, True)

                'add config filters
                If (oSubTable.ContainsConfigIgnoreColumn) Then oQuery.Where.AddSimplePart(oSubTable.ConfigIgnoreField, False)
                If (oSubTable.ContainsVersionColumn) Then oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oSubTable.VersionField))
            Next
        End If

        Return oQuery
    End Function


    ''' <summary>
    ''' Queries CS joined with FI through an explicit join map entry. It then groups consecutive
    ''' rows that share the same 9S803, 9S804 and 9S805 values into one list each.
    ''' </summary>
    Private Sub AddCMSRowSets(oDataBlock As clDataBlock, ByRef colRowSets As List(Of List(Of clRowData)))
        Dim oQuery As New clSQLQueryNew(xtbl.CS.Table, enSqlFlags.None)

        oQuery.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("9S", "7Q", "9S67Q", "7Q813", "9S999", "7Q999", Nothing, True, False, True, True, False, False))

        ' Rows need all three grouping fields filled, so every row yields a complete identifier.
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9S803"))
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9S804"))
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9S805"))

        'add config filters
        If (xtbl.CS.Table.ContainsConfigIgnoreColumn) Then oQuery.Where.AddSimplePart(xtbl.CS.Table.ConfigIgnoreField, False)
        If (xtbl.CS.Table.ContainsVersionColumn) Then oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.CS.Table.VersionField))

        ' This OR filter is added as a single Where part, so its two alternatives are ANDed with
        ' the conditions above.
        Dim oOrFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)

        oOrFilter.AddSimplePart("7Q809", False, mdPublicEnums.enClause_Operator.Clause_EqualOrNull)
        oOrFilter.AddSimplePart("7Q000", Nothing)

        oQuery.Where.Parts.Add(oOrFilter)

        ' A row passes if any one branch matches. Each branch pairs one fixed 9S805 value with an
        ' IN list of configured issuers or products on 9S803 or 9S804.
        Dim oOuterOrFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
        Dim oAndFilterProduct As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        Dim oAndFilterIssuer As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        Dim oAndFilterSystem As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)

        oAndFilterProduct.AddSimplePart("9S805", "2A")
        oAndFilterProduct.Parts.Add(New clSQLQueryNew.clConditionIn("9S803", mColConfigIssuers.ToArray()))

        oAndFilterIssuer.AddSimplePart("9S805", "21")
        oAndFilterIssuer.Parts.Add(New clSQLQueryNew.clConditionIn("9S803", mColConfigProducts.ToArray()))

        oAndFilterSystem.AddSimplePart("9S805", "29")
        oAndFilterSystem.Parts.Add(New clSQLQueryNew.clConditionIn("9S804", mColConfigProducts.ToArray()))

        oOuterOrFilter.Parts.Add(oAndFilterProduct)
        oOuterOrFilter.Parts.Add(oAndFilterIssuer)
        oOuterOrFilter.Parts.Add(oAndFilterSystem)

        oQuery.Where.Parts.Add(oOuterOrFilter)

        ' Sorting by the three identifier fields first keeps each group contiguous for the loop
        ' below; 9S000 orders rows within a group.
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9S803"))
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9S804"))
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9S805"))
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9S000"))

        Dim oCompareID As clRowIdentifier = Nothing
        Dim colRowSet As New List(Of clRowData)

        For Each oRow As clRowData In oQuery.GetHierarchicalRowDataList(oDataBlock)
            ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)

            Dim oNewCompareID As clRowIdentifier = New clRowIdentifier(oRow.FieldData("9S803").ValueString, oRow.FieldData("9S804").ValueString, oRow.FieldData("9S805").ValueString)

            ' The first row seeds the comparison so that it does not close an empty list.
            If (oCompareID Is Nothing) Then
                oCompareID = oNewCompareID
            End If

            ' A new identifier closes the current list and starts a new one.
            If Not oCompareID.Equals(oNewCompareID) Then
                If colRowSet.Count > 0 Then
                    colRowSets.Add(colRowSet)
                End If

                colRowSet = New List(Of clRowData)
                oCompareID = oNewCompareID
            End If

            colRowSet.Add(oRow)

        Next

        ' Adds the last group. A query with no rows adds nothing.
        If colRowSet.Count > 0 Then
            colRowSets.Add(colRowSet)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Replaces the UID in a given formula from script
    ''' </summary>
    ''' <param name="strCode">The formula</param>
    ''' <param name="strNewOwner">The new Owner</param>
    ''' <returns>The formula in which the old uid was replaced with the new one</returns>
    ''' <remarks></remarks>
    Public Function ReplaceUIDInWebScript(strCode As String, strNewOwner As String) As String

        ' Swaps between two owners. If the new owner is ConfigurationOwner, the text being
        ' replaced is the settings UID; otherwise it is ConfigurationOwner. For example, with
        ' ConfigurationOwner C and UID U, new owner C replaces U with C, and new owner X replaces
        ' C with X.
        Dim strOldOwner As String = If(strNewOwner = ConfigurationOwner, mdGlobals.Settings.UID, ConfigurationOwner)

        ' Each pattern wraps the old owner in a capture group, but the replacement strings do not
        ' use it.
        Dim strPackageRegexXstackdb As String = "package xstackdb_(" & strOldOwner & ");"
        Dim strPackageRegexMimevel As String = "package mimevel_(" & strOldOwner & ");"
        Dim strPackageRegexDev As String = "package dev_(" & strOldOwner & ");"
        Dim strPackageRegexStaging As String = "package staging_(" & strOldOwner & ");"
        Dim strPackageRegexProd As String = "package prod_(" & strOldOwner & ");"
        Dim strPackageRegexProduction As String = "package production_(" & strOldOwner & ");"
        Dim strClassRegex As String = "Script_(" & strOldOwner & ")_"
        Dim strFunctionTypeRegex As String = "class (" & strOldOwner & ")_"

        ' All six package prefixes become xstackdb_ with the new owner. For example, "package
        ' dev_U;" turns into "package xstackdb_C;".
        strCode = Regex.Replace(strCode, strPackageRegexXstackdb, "package xstackdb_" & strNewOwner & ";")
        strCode = Regex.Replace(strCode, strPackageRegexMimevel, "package xstackdb_" & strNewOwner & ";")
        strCode = Regex.Replace(strCode, strPackageRegexDev, "package xstackdb_" & strNewOwner & ";")
        strCode = Regex.Replace(strCode, strPackageRegexStaging, "package xstackdb_" & strNewOwner & ";")
        strCode = Regex.Replace(strCode, strPackageRegexProd, "package xstackdb_" & strNewOwner & ";")
        strCode = Regex.Replace(strCode, strPackageRegexProduction, "package xstackdb_" & strNewOwner & ";")
        ' These two patterns have no anchors, so every occurrence anywhere in the code is
        ' replaced.
        strCode = Regex.Replace(strCode, strClassRegex, "Script_" & strNewOwner & "_")
        strCode = Regex.Replace(strCode, strFunctionTypeRegex, "class " & strNewOwner & "_")

        Return strCode
    End Function

    Public Function ReplaceUIDInXForm(strCode As String, strNewOwner As String) As String
        ' Chooses the old owner the same way as ReplaceUIDInWebScript.
        Dim strOldOwner As String = If(strNewOwner = ConfigurationOwner, mdGlobals.Settings.UID, ConfigurationOwner)

        ' As a regex, \" matches a quote and \: matches a colon. The pattern finds
        ' formula="script:OLD_ and the replacement writes formula="script:NEW_.
        Dim strFunction = "formula=\""script\:" & strOldOwner & "_"

        strCode = Regex.Replace(strCode, strFunction, "formula=""script:" & strNewOwner & "_")

        Return strCode
    End Function

    Private Function MandatorConfiguration(oDataBlock As clDataBlock, oTable As mdFieldmap.TableMap.Entry) As clMandatorConfiguration
        ' Creates a new configuration object on every call; nothing is cached.
        Return New clMandatorConfiguration(oDataBlock, oTable)
    End Function

End Module
