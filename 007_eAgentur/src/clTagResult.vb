''' <summary>
''' Loads the tags that apply to one record, identified by a row identifier, and answers questions
''' about them. Every loading path starts from GetBaseQuery or GetBaseQueryCount, which join HI to
''' HA, and then calls PatchSQL, which adds an OR filter and a DECLARE script chosen by the record's
''' table. The constructors and GetTagList check whether the query has any parameters or
''' declaration, and otherwise turn the rows into clTag objects through RowFactory and keep them in
''' Tags. CheckAccess asks the loaded tags in turn and stops at the first failure, while TagCount
''' and HasTags run a count query instead of loading rows.
''' </summary>
Public Class clTagResult

    REM Properties

    Public Tags As clBindingListView(Of clTag)

    ''' <summary>
    ''' The record whose tags were loaded; set by the loading constructors and GetTagList, and left
    ''' Nothing by the parameterless constructor.
    ''' </summary>
    Public ObjectID As clRowIdentifier

#Region " Constructor"

    Sub New()
        ' Tags is set in every constructor before any query work, so State and CheckAccess can
        ' enumerate it without a Nothing check.
        Tags = New clBindingListView(Of clTag)()
    End Sub

    ''' <summary>
    ''' Loads tags for oRI, optionally only those whose column 2G802 has the bit for nAction set;
    ''' bFullTags selects all HI and HA columns instead of the short field list. The target table is
    ''' not validated here, so a table without a case in PatchSQL makes it throw.
    ''' </summary>
    Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier, Optional nAction As clTagAction.enTagActionBitNo? = Nothing, Optional bFullTags As Boolean = False)
        Tags = New clBindingListView(Of clTag)()
        ObjectID = oRI

        Using oSQL As clSQLQueryNew = GetBaseQuery(bFullTags)
            ' Passes False for sub-records, so only the matches PatchSQL builds for the record's
            ' own table in that mode are selected.
            PatchSQL(oDataBlock, oSQL, ObjectID, False)

            If nAction.HasValue Then
                ' The enum value is a bit number turned into a mask: bit number 3 gives 2 ^ 3 = 8.
                ' The inner CInt is needed because ^ works on Double, and the outer CInt turns the
                ' Double result back into an Integer.
                oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBitCheck("2G802", CInt(2 ^ CInt(nAction.Value)), False))
            End If
            ' The query is skipped, and Tags stays an empty list, only when the query has neither
            ' parameters nor a declaration.
            If oSQL.Parameters Is Nothing OrElse oSQL.Parameters.Count = 0 Then
                If mdTools.IsEmpty(oSQL.Declaration) Then
                    Tags = New clBindingListView(Of clTag)() 'To prevent unnecessary roundtrip to the server
                    Exit Sub
                End If
            End If

            ' RowFactory runs the query and builds one clTag per returned row; the lambda ignores
            ' its own d argument and uses the captured oDataBlock.
            Tags = New clBindingListView(Of clTag)(clDataEngine.clRowStream.RowFactory(Of clTag)(oDataBlock, oSQL, Function(d As clDataBlock, r As clRowData) New clTag(oDataBlock, r)))
        End Using
    End Sub

    ''' <summary>
    ''' Loads at most nMaxTagsForPriority full tags for oRI, ordered first by 2G806 with nulls
    ''' placed last and then by 2G800, so callers receive the leading entries of that ordering.
    ''' </summary>
    Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier, nMaxTagsForPriority As Integer)
        Tags = New clBindingListView(Of clTag)()
        ObjectID = oRI

        Using oSQL As clSQLQueryNew = GetBaseQuery(True)
            PatchSQL(oDataBlock, oSQL, ObjectID, False)

            oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("2G806", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))

            'BN First ...
            oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("2G800", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            ' Works together with the sort above: a value of 1, for example, returns only the
            ' first tag in the ordering.
            oSQL.MaxRecords = nMaxTagsForPriority

            If oSQL.Parameters Is Nothing OrElse oSQL.Parameters.Count = 0 Then
                If mdTools.IsEmpty(oSQL.Declaration) Then
                    Tags = New clBindingListView(Of clTag)() 'To prevent unnecessary roundtrip to the server
                    Exit Sub
                End If
            End If

            Tags = New clBindingListView(Of clTag)(clDataEngine.clRowStream.RowFactory(Of clTag)(oDataBlock, oSQL, Function(d As clDataBlock, r As clRowData) New clTag(oDataBlock, r)))
        End Using
    End Sub

#End Region

#Region " Properties"

    Public ReadOnly Property State As Boolean
        Get
            ' True when at least one tag was loaded; an empty result, including the shortcut
            ' without a server call, gives False.
            Return Tags.Count > 0
        End Get
    End Property

#End Region

#Region " Methods"

    ''' <summary>
    ''' Loads the tags on the event's target filtered to the event's action bit and then delegates
    ''' to the instance method, so only tags relevant to that action are asked.
    ''' </summary>
    Public Shared Function CheckAccess(oDataBlock As clDataBlock, oEventArgs As clTagAction.clTagActionEventArgs) As clTagAction.clTagActionCheckAccessResult
        Dim oTagResult As New clTagResult(oDataBlock, oEventArgs.Target, oEventArgs.Action, False)
        Return oTagResult.CheckAccess(oEventArgs)
    End Function

    Public Function CheckAccess(oEventArgs As clTagAction.clTagActionEventArgs) As clTagAction.clTagActionCheckAccessResult
        ' Tags are asked in list order and the first failed result is returned at once, so later
        ' tags are not checked. With no tags, or none failing, a clTagActionCheckAccessResultNone
        ' is returned.
        For Each oTag In Tags
            Dim CheckResult = oTag.CheckAccess(oEventArgs)
            If CheckResult.CheckFailed Then
                Return CheckResult
            End If
        Next

        'Ok
        Return New clTagAction.clTagActionCheckAccessResultNone()
    End Function

    ''' <summary>
    ''' Unlike the constructors, this checks the target table first and returns Nothing, not an
    ''' empty result, for tables clTag does not accept, so callers must handle Nothing.
    ''' bIncludeTagsFromSubRecords is passed through to PatchSQL unchanged.
    ''' </summary>
    Public Shared Function GetTagList(oDataBlock As clDataBlock, oRI As clRowIdentifier, bFullTags As Boolean, bIncludeTagsFromSubRecords As Boolean) As clTagResult
        If Not clTag.ValidTargetTable(oRI.TableID) Then Return Nothing

        Using oSQL As clSQLQueryNew = GetBaseQuery(bFullTags)

            PatchSQL(oDataBlock, oSQL, oRI, bIncludeTagsFromSubRecords)

            Dim oResult As New clTagResult

            oResult.ObjectID = oRI
            If oSQL.Parameters Is Nothing OrElse oSQL.Parameters.Count = 0 Then
                If mdTools.IsEmpty(oSQL.Declaration) Then
                    oResult.Tags = New clBindingListView(Of clTag)() 'To prevent unnecessary roundtrip to the server
                    Return oResult
                End If
            End If

            oResult.Tags = New clBindingListView(Of clTag)(clDataEngine.clRowStream.RowFactory(Of clTag)(oDataBlock, oSQL, Function(d As clDataBlock, r As clRowData) New clTag(oDataBlock, r)))

            ' The result is returned through the function name. Assigning it inside the Using
            ' block still disposes oSQL when the function exits.
            GetTagList = oResult

        End Using
    End Function

    ''' <summary>
    ''' Builds the shared SELECT from HI inner-joined with HA, so only HI rows that have a matching
    ''' HA row are returned. The column set depends on bFullTags.
    ''' </summary>
    Friend Shared Function GetBaseQuery(bFullTags As Boolean) As clSQLQueryNew
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)

        oSQL.From.Table = xtbl.HI.Table
        oSQL.From.AddTable(xtbl.HA.Table, JOIN_TYPE.INNER_JOIN)

        If bFullTags Then
            oSQL.Fields.AddRange(xtbl.HI.Table.Fields)
            oSQL.Fields.AddRange(xtbl.HA.Table.Fields)
        Else
            oSQL.Fields.AddRange({"2F000", "2F6B0", "2F650", "2F610", "2F680", "2F620", "2F621", "2F608", "2F62G", "2G800", "2G803", "2G802", "2G805", "2G804", "2G698"})
        End If

        Return oSQL
    End Function

    ''' <summary>
    ''' Uses the same FROM and join as GetBaseQuery but selects only a count over 2F000 under the
    ''' alias Count, so TagCount reads one scalar.
    ''' </summary>
    Friend Shared Function GetBaseQueryCount() As clSQLQueryNew
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)

        oSQL.From.Table = xtbl.HI.Table
        oSQL.From.AddTable(xtbl.HA.Table, JOIN_TYPE.INNER_JOIN)

        oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("2F000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, "Count"))

        Return oSQL
    End Function

    Friend Shared Function TagCount(DataBlock As clDataBlock, oRI As clRowIdentifier) As Integer
        ' A missing or empty identifier yields 0 without building a query.
        If oRI Is Nothing OrElse oRI.IsEmpty Then Return 0

        Using oSQL As clSQLQueryNew = GetBaseQueryCount()

            PatchSQL(DataBlock, oSQL, oRI, False)

            If oSQL.Parameters Is Nothing OrElse oSQL.Parameters.Count = 0 Then
                If mdTools.IsEmpty(oSQL.Declaration) Then
                    Return 0 'To prevent unnecessary roundtrip to the server
                End If
            End If

            ' Runs the count as a single value and converts it with MakeInt. The parameter list is
            ' passed as an array.
            Return MakeInt(DataBlock.GetDataEngine().GetValueFromQuery(oSQL.GetSQL(), False, oSQL.Parameters.ToArray(), True))
        End Using
    End Function

    Friend Shared Function HasTags(DataBlock As clDataBlock, oRI As clRowIdentifier) As Boolean
        ' Runs a full count through TagCount, so it costs as much as counting.
        Return TagCount(DataBlock, oRI) > 0
    End Function

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal by doubling each quote, so a'b becomes
    ''' a''b. Nothing becomes an empty string, which gives the literal ''.
    ''' </summary>
    Private Shared Function SqlLiteral(oValue As Object) As String
        If oValue Is Nothing Then Return ""
        Return oValue.ToString().Replace("'", "''")
    End Function

    '2F000	HI_ID	HI_Info	2F6B0	08,10,20,21,50	B0  BN  VT  PR  KU  LD
    '2F650	08,10,20,21,50	B0
    '2F610	08,10,20,21,50	10
    '2F680	08,10,20,21,50	20
    '2F620	08,10,20,21,50	21
    '2F621	08,10,20,21,50	10
    '2F608	08,10,20,21,50	08,10

    '2F622	08,10,20,21,50	30
    '2F623	08,10,20,21,50	40
    '2F625	08,10,20,21,50	B0



    '$(PartnerID)	50	50	B0
    '$(CustomerID)	10	50/10 10 21	B0-10/B0-50 10-21 B0
    '$(ProductID)	21	50/10 21	B0-10/B0-50 21

    '$(ContractID)	20	50/10 80/21/20 21	B0/10-21-20-80 21-20-80 10-20 20 B0-10/B0-50
    '$(RiskID)	20	50/10 10 20 21	B0-10/B0-50 10-20 B0 (RISIKO ist den BETRÄGEN noch überGEORDNET)
    '$(CoverageID)	20	50/10 10 20 21	B0-10/B0-50 10-20 B0
    '$(PartnerRoleID)	21	50/10 21	B0-10/B0-50 21

    Friend Shared Sub PatchSQL(oDataBlock As clDataBlock, oSQL As clSQLQueryNew, oRI As clRowIdentifier, bIncludeTagsFromSubRecords As Boolean)
        ' Adds to oSQL one OR group of table-specific conditions and sets its Declaration to a
        ' DECLARE script. The script defines @ID and @Owner from the key and owner of oRI, plus
        ' helper variables for some tables. Values are embedded as quoted literals through
        ' SqlLiteral, and the parameter list set at the end stays empty.
        Dim nCount As Integer = 0

        Dim oParam As List(Of Data.Common.DbParameter) = New List(Of Data.Common.DbParameter)
        Dim sbWhereLines As System.Text.StringBuilder = New Text.StringBuilder()
        Dim oWhere As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)

        ' The OR group is added as one part of the outer Where, so other parts, such as the action
        ' bit check, are separate parts alongside it.
        oSQL.Where.Parts.Add(oWhere)

        ' The loop runs over a one-element array and nCount stays 0, so every variable ends in 0,
        ' for example @ID0 and @Owner0.
        For Each xRI As clRowIdentifier In {oRI}

            ' The SQL type of @ID follows the key field, except for auto-counter keys, where it
            ' uses HI's column for that table: TableID 10 looks up FieldMap("2F610").
            sbWhereLines.AppendFormat("DECLARE @ID{0} {1} = '{2}'", nCount, If(xRI.Table.KeyField.FieldType = enFieldType.enAutoCounterXP, DBLayer.GetSQLFieldType(FieldMap("2F6" & xRI.Table.TableID).FieldType, False, -1), DBLayer.GetSQLFieldType(xRI.Table.KeyField.FieldType, False, -1)), SqlLiteral(xRI.Key))
            sbWhereLines.AppendLine()
            sbWhereLines.AppendFormat("DECLARE @Owner{0} {1} = '{2}'", nCount, DBLayer.GetSQLFieldType(xRI.Table.OwnerField.FieldType, True, -1), SqlLiteral(xRI.Owner))
            sbWhereLines.AppendLine()

            Select Case xRI.TableID
                Case xtbl.AD.Table.Token
                    '$(HolderID)	B0	B0	B0
                    'Hier kann natürlich RI.Key nur BN sein ...

                    If bIncludeTagsFromSubRecords AndAlso xRI.Equals(oRI) Then
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.AD.Table.Token} */ ({FieldMap("2F6B0").RealFieldName} = @ID{nCount}          )"))
                    Else
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.AD.Table.Token} */ ({FieldMap("2F6B0").RealFieldName} = @ID{nCount}          AND HA_TableID = '{xtbl.AD.Table.Token}')"))
                    End If

                Case xtbl.BE.Table.Token
                    ' Looks up the address ID so that tags attached to the address (HA_TableID B0)
                    ' are returned in both modes. The sub-record flag only removes the table
                    ' restriction on the direct match.
                    sbWhereLines.AppendFormat("DECLARE @AddressID{0} {1} = (SELECT BE_AddressID FROM Agentur_BE_Betreuer WHERE BE_BeNr = @ID{0} AND BE_Owner = @OWNER{0})", nCount, DBLayer.GetSQLFieldType(FieldMap("506B0").FieldType, False, -1))
                    sbWhereLines.AppendLine()

                    If bIncludeTagsFromSubRecords Then
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.BE.Table.Token} */ ({FieldMap("2F650").RealFieldName} = @ID{nCount}           OR (HI_AddressID = @AddressID{nCount}   AND HA_TableID = 'B0') )"))
                    Else
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.BE.Table.Token} */ (({FieldMap("2F650").RealFieldName} = @ID{nCount}          AND HA_TableID = '{xtbl.BE.Table.Token}') OR (HI_AddressID = @AddressID{nCount}   AND HA_TableID = 'B0'))"))
                    End If

                Case xtbl.KU.Table.Token
                    ' Follows the same pattern as the BE case, using the customer's address ID.
                    sbWhereLines.AppendFormat("DECLARE @AddressID{0} {1} = (SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = @ID{0} AND KU_Owner = @OWNER{0})", nCount, DBLayer.GetSQLFieldType(FieldMap("106B0").FieldType, False, -1))
                    sbWhereLines.AppendLine()

                    If bIncludeTagsFromSubRecords Then
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.KU.Table.Token} */ ({FieldMap("2F610").RealFieldName} = @ID{nCount}           OR (HI_AddressID = @AddressID{nCount}   AND HA_TableID = 'B0'))"))
                    Else
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.KU.Table.Token} */ (({FieldMap("2F610").RealFieldName} = @ID{nCount}          AND HA_TableID = '{xtbl.KU.Table.Token}') OR (HI_AddressID = @AddressID{nCount}   AND HA_TableID = 'B0'))"))
                    End If

                Case xtbl.PR.Table.Token
                    If bIncludeTagsFromSubRecords Then
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.PR.Table.Token} */ ({FieldMap("2F621").RealFieldName} = @ID{nCount}          )"))
                    Else
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.PR.Table.Token} */ ({FieldMap("2F621").RealFieldName} = @ID{nCount}          AND HA_TableID = '{xtbl.PR.Table.Token}')"))
                    End If

                Case xtbl.LD.Table.Token
                    If bIncludeTagsFromSubRecords Then
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/* RI{nCount} {xtbl.LD.Table.Token} */ ({FieldMap("2F608").RealFieldName} = @ID{nCount}          )"))
                    Else
                        oWhere.Parts.Add(
                         New clSQLQueryNew.clConditionComplex(
                             $"/* RI{nCount} {xtbl.LD.Table.Token} */ ({FieldMap("2F608").RealFieldName} = @ID{nCount}          AND HA_TableID = '{xtbl.LD.Table.Token}')"))
                    End If

                ' Matches customer tags by @ID, product tags by @OWNER, and tags on this exact
                ' customer and product pair. Only without sub-records are the pair tags restricted
                ' to table 80 and the address tags (B0) added, although @AddressID is declared in
                ' both modes.
                Case "80"
                    sbWhereLines.AppendFormat("DECLARE @AddressID{0} {1} = (SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = @ID{0})", nCount, DBLayer.GetSQLFieldType(FieldMap("106B0").FieldType, False, -1))
                    sbWhereLines.AppendLine()

                    If bIncludeTagsFromSubRecords Then
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/*  RI{nCount} BN: KU +PR */ ((HI_Customer = @ID{nCount}         AND HA_TableID = '10') OR (HI_Product  = @OWNER{nCount}      AND HA_TableID = '21') OR (HI_Holding  = @ID{nCount}         AND HI_Product = @OWNER{nCount} ))"))
                    Else
                        oWhere.Parts.Add(
                            New clSQLQueryNew.clConditionComplex(
                                $"/*  RI{nCount} BN: KU +PR */ ((HI_Customer = @ID{nCount}         AND HA_TableID = '10') OR (HI_Product  = @OWNER{nCount}      AND HA_TableID = '21') OR (HI_Holding  = @ID{nCount}         AND HI_Product = @OWNER{nCount} AND HA_TableID = '80') OR (HI_AddressID = @AddressID{nCount}   AND HA_TableID = 'B0'))"))
                    End If

                Case "20"
                    ' Derives the customer number from the contract, then the customer's address
                    ' ID, and matches customer, holding, contract, product and address tags.
                    ' bIncludeTagsFromSubRecords has no effect for this table.
                    sbWhereLines.AppendFormat("DECLARE @CustomerNo{0} {1} = (SELECT VT_MgNr FROM Agentur_VT_Vertraege WHERE VT_VertragsNR = @ID{0} AND VT_Owner = @OWNER{0})", nCount, DBLayer.GetSQLFieldType(FieldMap("20610").FieldType, False, -1))
                    sbWhereLines.AppendLine()
                    sbWhereLines.AppendFormat("DECLARE @AddressID{0} {1} = (SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = @CustomerNo{0})", nCount, DBLayer.GetSQLFieldType(FieldMap("106B0").FieldType, False, -1))
                    sbWhereLines.AppendLine()

                    oWhere.Parts.Add(
                        New clSQLQueryNew.clConditionComplex(
                            $"/*  RI{nCount} VT: KU + BN + PR */ ((HI_Customer = @CustomerNo{nCount}   AND HA_TableID = '10') OR (HI_Holding  = @CustomerNo{nCount}   AND HI_Product = @OWNER{nCount} AND HA_TableID = '80') OR (HI_Contract = @ID{nCount}           AND HI_Product = @OWNER{nCount} AND HA_TableID = '20') OR (HI_Product  = @OWNER{nCount}        AND HA_TableID = '21') OR (HI_AddressID = @AddressID{nCount}   AND HA_TableID = 'B0'))"))

                Case Else
                    ' A table without a case stops here with an exception, so no query runs with
                    ' an empty OR group.
                    Throw New mimevel.common.Exceptions.MimevelException("no query for table " & xRI.TableID)

            End Select
        Next

        ' Stores the accumulated DECLARE lines on the query; they define the variables that the
        ' conditions above refer to.
        oSQL.Declaration = sbWhereLines.ToString

        ' This list is never filled, since all values go into the declaration as literals.
        oSQL.Parameters = oParam
    End Sub

#End Region

End Class
