' Builds the SQL used to export rows of mapped tables, their deleted-row records and the field-map
' definitions as XML. It also offers factories for data blocks and helpers that turn filter and
' dom expressions into SQL. GetExportTableQueryWhere produces a WHERE clause that
' GetExportTableQueryCore places after its main SELECT, and GetDeletedWhere supplies the extra
' condition for that SELECT's deleted-row branch. Every select column goes through
' AppendForXmlField, which writes the aliased column and records its field entry in the caller's
' list, so the list follows the column order. Option Compare Text makes every = and <> string
' comparison here case-insensitive, including the table-ID checks.
Option Compare Text

Partial Public Class clDataEngine

#Region "Private Constants"

#End Region

#Region "Member Variables"

#End Region ' Member Variables

#Region "ExportFunctions"

    ''' <summary>
    ''' Returns one of three clause shapes. With bDeleted it filters on an empty key value. With
    ''' bOnlyChanged it selects changed or never-replicated rows of the access user, narrowed by the
    ''' optional cutoff, per-table parent filters, reference checks, skip flags and the
    ''' excluded-product list. Otherwise it selects all rows of the access user. strAdditionalWhere
    ''' is appended in every mode except bDeleted.
    ''' </summary>
    Friend Function GetExportTableQueryWhere(strTableID As String, bOnlyChanged As Boolean, strUser As String, bDeleted As Boolean, strAdditionalWhere As String, bCheckReferences As Boolean, dtOnlyModifiedBefore As Date?) As String
        Dim objTable As TableMap.Entry = Me.TableMap.Item(strTableID)
        Dim strClause As New Text.StringBuilder()

        Dim strAccessUser As String = strUser
        ' Rows of tables "93", "H0" and "24" are selected by constSystemOwner rather than the
        ' calling user. GetExportTableQueryCore repeats the same list twice, and all three places
        ' must stay in sync.
        If strTableID.IsAnyOf("93", "H0", "24") Then
            strAccessUser = constSystemOwner
        End If

        If bDeleted Then
            strClause.AppendLine("WHERE " & Me.GetSQLPart(objTable.KeyField, "", False, enClause_Operator.Clause_Equals))
        ElseIf bOnlyChanged Then
            ' A row counts as pending when its Changed flag is true or it has no replication date,
            ' and it must also belong to the access user.
            strClause.AppendLine("WHERE (" & Me.GetSQLPart(objTable.ChangedField, True, False, enClause_Operator.Clause_Equals) & " Or " & Me.GetSQLPart(objTable.ReplicationDateField, Nothing, False, enClause_Operator.Clause_IS) & ") And " & Me.GetSQLPart(objTable.OwnerField, strAccessUser, False, enClause_Operator.Clause_Equals))

            ' The cutoff uses the modified stamp when the table has one and otherwise the created
            ' stamp. Rows whose stamp is NULL always pass. A table with neither column gets no
            ' cutoff.
            If dtOnlyModifiedBefore.HasValue Then
                If objTable.ContainsModifiedColumns Then
                    strClause.AppendLine(" AND (" & objTable.ModifiedField.GetSQL & " IS NULL OR " & Me.GetSQLPart(objTable.ModifiedField, dtOnlyModifiedBefore.Value, False, enClause_Operator.Clause_LessThan) & ")")
                ElseIf objTable.ContainsCreatedColumns Then
                    strClause.AppendLine(" AND (" & objTable.CreatedField.GetSQL & " IS NULL OR " & Me.GetSQLPart(objTable.CreatedField, dtOnlyModifiedBefore.Value, False, enClause_Operator.Clause_LessThan) & ")")
                End If
            End If
            ' folgende Filter wendet auch rXP bei der Auswahl zu übertragender Datensätze an

            ' Berater bezogene Filterns
            If objTable.TableID = "50" Then
                ' A table "50" row passes only when its structure and recruiter references are
                ' empty, point to the row itself, or point to a row of the same table that already
                ' has a replication date. A row is therefore held back until the row it refers to
                ' has been replicated.
                strClause.AppendLine(vbTab & "AND (IsNull(BE_StrukturBeNr, '') = '' OR BE_BeNr = BE_StrukturBeNr OR (SELECT be2.BE_ReplicationDate FROM Agentur_BE_betreuer be2 WHERE be2.BE_BeNr = Agentur_BE_betreuer.BE_StrukturBeNr) IS NOT NULL)")
                strClause.AppendLine(vbTab & "AND (IsNull(BE_WerberBeNr, '') = '' OR BE_BeNr = BE_WerberBeNr   OR (SELECT be2.BE_ReplicationDate FROM Agentur_BE_betreuer be2 WHERE be2.BE_BeNr = Agentur_BE_betreuer.BE_WerberBeNr  ) IS NOT NULL)")
            ElseIf objTable.TableID = "93" Then
                ' Table "93" rows are exported when their category is not empty and not in the
                ' listed system categories and their key is not in the non-synchronizable list.
                ' Keys returned by GetSynchronizableConfigParameters(True) are exported whatever
                ' their category.
                strClause.AppendLine(vbTab & "AND ((IsNull(PM_Category, '') NOT IN ('', 'Synchronisation', 'System', 'Pfade', 'Interner Status')")
                strClause.AppendLine(vbTab & "AND PM_Key NOT IN ('" & Join(clSyncSystem.GetSynchronizableConfigParameters(False).ToArray, "','") & "') )")
                strClause.AppendLine(vbTab & "OR PM_Key IN ('" & Join(clSyncSystem.GetSynchronizableConfigParameters(True).ToArray, "','") & "'))")
            ElseIf objTable.TableID = "8A" Then
                ' A child row with a parent ID passes only once the parent with the same ID and
                ' owner in the same table has a replication date. Tables "G1" and "7K" below
                ' follow the same pattern.
                strClause.AppendLine(vbTab & "AND (IsNull(AB_ParentID, '') = '' OR (SELECT ab2.AB_ReplicationDate FROM Fonds_AB_AnteilsBuchungen ab2 WHERE ab2.AB_ID = Fonds_AB_AnteilsBuchungen.AB_ParentID AND ab2.AB_Owner = Fonds_AB_AnteilsBuchungen.AB_Owner) IS NOT NULL)")
            ElseIf objTable.TableID = "G1" Then
                strClause.AppendLine(vbTab & "AND (IsNull(WA_ParentID, '') = '' OR (SELECT wa2.WA_ReplicationDate FROM Fonds_WA_WertArten wa2 WHERE wa2.WA_ID = Fonds_WA_WertArten.WA_ParentID AND wa2.WA_Owner = Fonds_WA_WertArten.WA_Owner) IS NOT NULL)")
            ElseIf objTable.TableID = "7K" Then
                strClause.AppendLine(vbTab & "AND (IsNull(EE_ParentID, '') = '' OR (SELECT ee2.EE_ReplicationDate FROM crm_EE_Events ee2 WHERE ee2.EE_ID = crm_EE_Events.EE_ParentID AND ee2.EE_Owner = crm_EE_Events.EE_Owner) IS NOT NULL)")
            End If

            ' die Referentielle Integrität bei der Datenübertragung ist nicht sichergestellt
            ' => denn es kann sein, dass zum Feld eines Datensatzes ein Referenzeintrag, auf den verwiesen wird, nicht übertragen wird. 
            ' => Damit der MW keine Datensätze in die Meldung stellt, die beim Übertragen eine Fehlermeldung auslösen, muss eine Liste mit Syncs.
            ' Von z.B. Tb Feldern, Sprachdateien, Partnerverwaltung... verstanden werden. Feldinhalte von solchen Datensätzen werden nicht übertragen
            Dim bVerifyReferences As Boolean = bCheckReferences
            ' For every reference join, an AND group is added that lets a row through when any of
            ' these holds: the referenced row exists in Table2 with a non-null 901 field, a
            ' matching key and a matching owner; the reference field is empty; the row itself
            ' already has a replication date. The extra OR branches below widen this group.
            If bVerifyReferences Then
                For Each tJoinMap As JoinMapEntry In objTable.JoinMap
                    If tJoinMap.IsReference Then

                        ' für alle Felder, die als Zielfeld ein Klassifizierungsfeld haben (mandatsabhängiges Fieldmap), 
                        ' soll die Referenzprüfung keine Überprüfung machen
                        If objTable.OwnerType = enOwnerType.enOwnerMandant Then
                            Dim objRefTable As TableMap.Entry = Nothing
                            Dim strOtherTableOwnerFieldID As String = String.Empty
                            If objTable.TableID = tJoinMap.Table1 Then
                                objRefTable = mdGlobals.TableMap.Item(tJoinMap.Table2)
                                strOtherTableOwnerFieldID = tJoinMap.Owner2
                            ElseIf objTable.TableID = tJoinMap.Table2 Then
                                objRefTable = mdGlobals.TableMap.Item(tJoinMap.Table1)
                                strOtherTableOwnerFieldID = tJoinMap.Owner1
                            End If
                            If objRefTable IsNot Nothing AndAlso objRefTable.OwnerType.IsAnyOf(enOwnerType.enOwnerVertrieb, enOwnerType.enOwnerMandator) Then
                                If strOtherTableOwnerFieldID = objRefTable.KeyField.FieldID Then
                                    Continue For
                                End If
                            End If
                        End If


                        ' The referenced table is always Table2 of the join. Its lowercased,
                        ' double-quoted token serves as the subquery alias, so its columns don't
                        ' clash with the outer table's columns.
                        Dim strAliasReferenceTable As String = """" & TableMap.Item(tJoinMap.Table2).Token.ToLower & """"
                        strClause.AppendLine(vbTab & "AND (")
                        strClause.Append("EXISTS (SELECT " & FieldMap.Item(tJoinMap.Field2).GetSQLWithAlias(False, strAliasReferenceTable) & " FROM " & TableMap.Item(tJoinMap.Table2).SQLTableName & " " & strAliasReferenceTable & " WHERE " & FieldMap.Item(tJoinMap.Table2 & "901").GetSQLWithAlias(False, strAliasReferenceTable) & " IS NOT NULL AND " & FieldMap.Item(tJoinMap.Field2).GetSQLWithAlias(False, strAliasReferenceTable) & " = " & FieldMap.Item(tJoinMap.Field1).GetSQL & " AND " & FieldMap.Item(tJoinMap.Owner1).GetSQL & " = " & FieldMap.Item(tJoinMap.Owner2).GetSQLWithAlias(False, strAliasReferenceTable) & ")")
                        strClause.Append(vbTab & vbTab & "OR IsNull(" & FieldMap.Item(tJoinMap.Field1).GetSQL & ", '') = '' OR NOT " & GetSQLPart(objTable.ReplicationDateField, Nothing, False, enClause_Operator.Clause_IS))
                        ' For joins that use a table discriminator column, rows whose
                        ' discriminator names a different table pass unchecked. The check then
                        ' applies only to rows that really point at Table2.
                        If tJoinMap.Table1 = "78" AndAlso tJoinMap.Field1 = "78801" Then
                            ' für jeden Table, der mit Dynamic Relations arbeitet, die Tabellenkennung mitübertragen
                            strClause.Append(" OR " & GetSQLPart(FieldMap.Item("78800"), tJoinMap.Table2, False, enClause_Operator.Clause_NotEqual))
                        ElseIf IsNotEmpty(tJoinMap.Table2Field) Then
                            strClause.Append(" OR " & GetSQLPart(FieldMap.Item(tJoinMap.Table2Field), tJoinMap.Table2, False, enClause_Operator.Clause_NotEqual))
                        End If

                        ' Sonderfall Erweiterte Gruppen -- hier nur Referenzen synchronisieren, für die Dst auch in der MG1 vorliegen
                        If tJoinMap.Table2 = "7R" AndAlso tJoinMap.Field2 = "7R000" Then
                            strClause.Append(" OR NOT EXISTS (Select " & FieldMap.Item(tJoinMap.Field2).GetSQLWithAlias(False, strAliasReferenceTable) & " FROM " & TableMap(tJoinMap.Table2).SQLTableName & " " & strAliasReferenceTable & " WHERE " & FieldMap.Item(tJoinMap.Field2).GetSQLWithAlias(False, strAliasReferenceTable) & " = " & FieldMap.Item(tJoinMap.Field1).GetSQL & " And " & FieldMap.Item(tJoinMap.Owner1).GetSQL & " = " & FieldMap.Item(tJoinMap.Owner2).GetSQLWithAlias(False, strAliasReferenceTable) & ")")

                        End If

                        ' Closes the group opened at the "AND (" above. Each join adds exactly one
                        ' balanced group.
                        strClause.AppendLine(")")

                    End If
                Next
            End If

            ' Tables "H0" and "7Q" additionally drop rows whose DontSynchronize flag is set.
            If strTableID = "H0" Then
                strClause.AppendLine(vbTab & "And (")
                strClause.AppendLine(vbTab & "MO_DontSynchronize = 0")
                strClause.AppendLine(")")
            End If

            If strTableID = "7Q" Then
                strClause.AppendLine(vbTab & "And (")
                strClause.AppendLine(vbTab & "FI_DontSynchronize = 0")
                strClause.AppendLine(")")
            End If


            ' falls der bei der Feldmap angegebene Owner = enOwnerProdukt, Feldmapdatensatz selektieren
            Dim bOwnerMandatOptional As Boolean = False
            ' Picks the column to test against the excluded-product list. For Vertrieb tables it
            ' is the owner column of the first reference join whose target table is owned by
            ' Produkt, and that join's optional flag is kept. For Produkt and Mandant tables it is
            ' the table's own owner field. For any other owner type no column is picked.
            Dim strMandantFieldIDWithProduktOwner As String = Nothing
            If objTable.OwnerType = enOwnerType.enOwnerVertrieb Then

                ' Suchen, ob als gf Mandant = enOwnerProdukt angegeben ist
                For Each tJoinMap As JoinMapEntry In objTable.JoinMap
                    If tJoinMap.IsReference AndAlso mdGlobals.TableMap.Item(tJoinMap.Table2).OwnerType = enOwnerType.enOwnerProdukt Then
                        strMandantFieldIDWithProduktOwner = mdGlobals.FieldMap.Item(tJoinMap.Owner1).GetSQL
                        bOwnerMandatOptional = tJoinMap.IsOptional
                        Exit For
                    End If
                Next

            ElseIf objTable.OwnerType = enOwnerType.enOwnerProdukt Then
                ' Suchen, ob das PDT der Produkt Owner ist
                strMandantFieldIDWithProduktOwner = objTable.OwnerField.GetSQL

            ElseIf objTable.OwnerType = enOwnerType.enOwnerMandant Then
                ' Suchen, ob der Mandant als Owner ist
                strMandantFieldIDWithProduktOwner = objTable.OwnerField.GetSQL
            End If

            ' The product filter is added only when a column was picked and the exclude list has
            ' entries. When the join is optional, rows with an empty or NULL product column pass
            ' as well.
            If IsNotEmpty(strMandantFieldIDWithProduktOwner) Then
                Dim oSyncList As clDataEngine.clIncludeExcludeLists = GetSyncProductsList()
                If oSyncList.moExcludeList.Count > 0 Then
                    strClause.AppendLine(vbTab & "And (")
                    If bOwnerMandatOptional Then strClause.Append("ISNULL(" & strMandantFieldIDWithProduktOwner & ",'')='' OR ")
                    strClause.Append(strMandantFieldIDWithProduktOwner & " Not In ('" & String.Join("','", oSyncList.moExcludeList.ToArray) & "')")
                    strClause.Append(")")
                End If
            End If
        Else
            ' A full export without the changed filter returns every row owned by the access user.
            strClause.AppendLine("WHERE " & Me.GetSQLPart(objTable.OwnerField, strAccessUser, False, enClause_Operator.Clause_Equals))
        End If


        ' Dieser Filter wird von rXP auch zugewendet
        If Not bDeleted Then
            ' The extra condition is wrapped in parentheses so that an OR inside it can't bypass
            ' the conditions built above.
            If IsNotEmpty(strAdditionalWhere) Then strClause.AppendLine(vbTab & "AND (" & strAdditionalWhere & ")")
        End If

        Return strClause.ToString
    End Function

    ''' <summary>
    ''' Returns an empty string for a full export. Otherwise it returns a leading " AND " with the
    ''' Changed test, because GetExportTableQueryCore appends this text directly after its
    ''' replication-date condition.
    ''' </summary>
    Public Function GetDeletedWhere(bOnlyChanged As Boolean) As String
        If Not bOnlyChanged Then Return ""
        Return " AND " & Me.GetSQLPart(xtbl.DL.Table.ChangedField, True, False, enClause_Operator.Clause_Equals)
    End Function

    ''' <summary>
    ''' Builds a SELECT with Tag=1, Parent=0 and aliased columns in the FOR XML EXPLICIT form, over
    ''' the table and strWhere. With bDeleted it adds a UNION ALL over table "94" whose columns must
    ''' line up position by position with the main select. If Nothing is passed for the field list,
    ''' a local list is created so the appends work, but the caller then gets no field list back.
    ''' </summary>
    Friend Function GetExportTableQueryCore(strTableID As String, strWhere As String, strDeletedWhere As String, strUser As String, bDeleted As Boolean, lMaxRecords As Integer, lstOutSelectFieldIDs As List(Of FieldMap.Entry), Optional eEncodeForXml As clDataEngine.enEncodeForXml = enEncodeForXml.EnableWhenPossible) As String
        Dim objTable As TableMap.Entry = Me.TableMap.Item(strTableID)
        Dim strQuery As New Text.StringBuilder("Select ")
        Dim strSelectFields As New Text.StringBuilder()
        Dim strSelectFieldsDeletedRows As New Text.StringBuilder()

        Dim strAccessUser As String = strUser
        If strTableID.IsAnyOf("93", "H0", "24") Then
            strAccessUser = constSystemOwner
        End If

        If lstOutSelectFieldIDs Is Nothing Then lstOutSelectFieldIDs = New List(Of FieldMap.Entry)

        ' With EnableWhenPossible, values are encoded only when database fields are not already
        ' XML-encoded and MwNeedsXmlEncodedValues is true. Always forces encoding, and any other
        ' value disables it.
        Dim bEncodeForXml As Boolean = False
        If eEncodeForXml = enEncodeForXml.EnableWhenPossible Then
            bEncodeForXml = Not XmlEncodeDatabaseFields
            If bEncodeForXml AndAlso Not MwNeedsXmlEncodedValues Then bEncodeForXml = False
        ElseIf eEncodeForXml = enEncodeForXml.Always Then
            bEncodeForXml = True
        End If


        ' When this is true, columns are named "_" plus the field ID, for example "_50100",
        ' instead of the real field name.
        Dim bUseFieldIDsAsKeys As Boolean = clSyncSystem.SyncServerIsMimevelLive
        ' The four leading columns are fixed: key, Changed flag, replication date as CONVERT style
        ' 127 (ISO 8601) text, and a synthetic Deleted column. On Postgres the key expression
        ' depends on bDeleted.
        Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objTable.KeyField, objTable.KeyField.GetSQLEx(enSqlFlags.None, If(mdGlobals.DBLayer.Postgres, bDeleted, False)), bEncodeForXml, bUseFieldIDsAsKeys)
        Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objTable.ChangedField, objTable.ChangedField.GetSQL, False, bUseFieldIDsAsKeys)
        Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objTable.ReplicationDateField, "Convert(NVARCHAR(30)," & objTable.ReplicationDateField.GetSQL & ", 127)", False, bUseFieldIDsAsKeys)

        ' The Deleted column has no table field. Its ID is the table ID plus "902", for example
        ' "50902", and its name is the token plus "_Deleted". Main rows carry 0 and deleted rows
        ' carry -1.
        Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, New FieldMap.Entry($"{objTable.TableID}902", $"{objTable.Token}_Deleted", enFieldType.enInt, objTable), "0", False, bUseFieldIDsAsKeys)

        ' The deleted branch mirrors the four leading columns with fields 94002, 94900 and 94901
        ' and the value -1. Every column added to the main select below must also add exactly one
        ' deleted-branch column, or the UNION ALL column counts diverge.
        If bDeleted Then
            strSelectFieldsDeletedRows.Append(vbTab).Append(Me.FieldMap.Item("94002").GetSQL).AppendLine(", ")
            strSelectFieldsDeletedRows.Append(vbTab).Append(Me.FieldMap.Item("94900").GetSQL).AppendLine(", ")
            strSelectFieldsDeletedRows.Append(vbTab).Append(Me.FieldMap.Item("94901").GetSQL).AppendLine(", ")
            strSelectFieldsDeletedRows.Append(vbTab).Append(objTable.Token & "_Deleted = -1")
        End If

        ' Calculated fields are skipped. So are fields whose IDs end in "000", "900" or "901",
        ' which keeps them out of the loop alongside the fixed leading columns.
        For Each objField As FieldMap.Entry In Me.TableMap.Item(strTableID).Fields

            If Not objField.IsCalculatedField Then

                Dim strSelectText As String = objField.GetSQL
                Dim strMyToken As String = objField.FieldID.Right(3)
                If strMyToken <> "000" AndAlso strMyToken <> "900" AndAlso strMyToken <> "901" Then

                    ' For the owner column (suffix "999") of tables "93", "H0" and "24", the
                    ' export sends the requesting user as a quoted literal instead of the stored
                    ' system owner. The deleted branch does the same. Other tables send the column
                    ' itself and, for deleted rows, field 94999.
                    If strMyToken = "999" Then
                        If strTableID.IsAnyOf("93", "H0", "24") Then
                            Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objField, "'" & mdDeEncode.QuoteSqlValue(mdDeEncode.EncodeSqlValueForMiddlewareEx(strUser)) & "'", bEncodeForXml, bUseFieldIDsAsKeys)
                            If bDeleted Then
                                strSelectFieldsDeletedRows.AppendLine(", ").Append(vbTab).Append("'" & mdDeEncode.QuoteSqlValue(mdDeEncode.EncodeSqlValueForMiddlewareEx(strUser)) & "'")
                            End If

                        Else
                            Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objField, strSelectText, bEncodeForXml, bUseFieldIDsAsKeys)
                            If bDeleted Then
                                strSelectFieldsDeletedRows.AppendLine(", ").Append(vbTab).Append(Me.FieldMap.Item("94999").GetSQL)
                            End If
                        End If
                    Else

                        ' STR with width 30 and 10 decimals writes fixed-point text; for example,
                        ' 0.00001 becomes "0.0000100000" once LTRIM removes the left padding.
                        ' Float columns are never HTML-encoded.
                        If objField.FieldType = enFieldType.enFloat Then
                            ' XS-2728: Exponentialschreibweise verhindern und alle Nachkommastellen übertragen
                            Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objField, "LTRIM(STR(" & objField.GetSQL & ",30,10))", False, bUseFieldIDsAsKeys)
                        ElseIf objField.FieldType = enFieldType.enMemo Then
                            ' Memo values are converted to NTEXT and may be encoded. BLOB values
                            ' are converted to IMAGE and are never encoded.
                            Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objField, "CONVERT(NTEXT, " & strSelectText & ")", bEncodeForXml, bUseFieldIDsAsKeys)
                        ElseIf objField.FieldType = enFieldType.enBLOB Then
                            Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objField, "CONVERT(IMAGE, " & objField.GetSQL & ")", False, bUseFieldIDsAsKeys)
                        Else
                            Me.AppendForXmlField(strSelectFields, lstOutSelectFieldIDs, objField, strSelectText, bEncodeForXml, bUseFieldIDsAsKeys)
                        End If

                        If bDeleted Then

                            ' For fields ending in "100", a deleted row gets the part of its 94000
                            ' ID after the last underscore. For "A_B_123", the reversed text plus
                            ' "_" is "321_B_A_", CHARINDEX gives 4, and RIGHT keeps "123". An ID
                            ' without an underscore is returned whole. The debug flag switches
                            ' this off, and every other column is NULL.
                            If objField.FieldID.EndsWith("100") AndAlso Not IsDebugFlagTrue("XMLTRANSFER_DISABLE_UPLOAD_DELETED_KEY2COLUMN", False) Then
                                strSelectFieldsDeletedRows.AppendLine(", ").Append(vbTab).Append("RIGHT(" & Me.FieldMap.Item("94000").GetSQL & ", CharIndex('_', REVERSE(DL_ID) + '_')-1)")
                            Else
                                strSelectFieldsDeletedRows.AppendLine(", ").Append(vbTab).Append("NULL")
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' TOP applies to each branch separately, because the deleted branch repeats it below.
        If lMaxRecords > 0 Then
            strQuery.Append("TOP ").Append(lMaxRecords)
        End If

        'WICHTIG: NICHT die Spalte für Child oder Parent mit Namen "Parent" oder "Child" versehen!! ms sql reagiert zickig!
        strQuery.AppendLine().Append(vbTab).Append("Tag=1, Parent=0 ").AppendLine(strSelectFields.ToString).AppendLine("FROM " & objTable.SQLTableName).AppendLine(strWhere.ToString)

        If bDeleted Then
            ' Deleted rows come from table "94" when they name this table ID, belong to the access
            ' user and have a replication date after 1900-01-01, plus strDeletedWhere. Keys that
            ' still exist in the live table for the same owner are excluded.
            strQuery.AppendLine("UNION ALL").Append(vbCrLf)
            strQuery.AppendLine("SELECT" & If(lMaxRecords > 0, " TOP " & lMaxRecords.ToString, ""))
            strQuery.AppendLine().Append(vbTab).Append("Tag=1, Parent=0, ").AppendLine(strSelectFieldsDeletedRows.ToString).AppendLine("FROM " & Me.TableMap.Item("94").SQLTableName).AppendLine("WHERE ")
            strQuery.AppendLine(Me.FieldMap.Item("94001").GetSQL & " = '" & strTableID & "' AND " & Me.GetSQLPart(xtbl.DL.Table.OwnerField, strAccessUser, False, enClause_Operator.Clause_Equals))
            strQuery.Append(vbTab).AppendLine("AND " & Me.GetSQLPart(xtbl.DL.Table.ReplicationDateField, #1/1/1900#, False, enClause_Operator.Clause_GreaterThan) & strDeletedWhere)

            strQuery.Append(vbTab).AppendLine("AND " & FieldMap("94002").GetSQL & " NOT IN (")
            strQuery.Append(vbTab).Append(vbTab).AppendLine("SELECT " & FieldMap(strTableID & "000").GetSQLEx(enSqlFlags.None, If(mdGlobals.DBLayer.Postgres, bDeleted, False)) & " FROM " & TableMap.Item(strTableID).SQLTableName)
            strQuery.Append(vbTab).Append(vbTab).AppendLine("WHERE " & GetSQLPart(strTableID & "999", strAccessUser, False, enClause_Operator.Clause_Equals))

            strQuery.Append(vbTab).Append(")")
        End If


        Return strQuery.ToString
    End Function

    ''' <summary>
    ''' Encoding wraps only memo, string and auto-counter values in dbo.EncodeHtml. Each column
    ''' starts with gmstrCommaNewLineTab, so the first one is separated from "Parent=0" as well. The
    ''' field is added to the list in the same order, and the same builder is returned for chaining.
    ''' </summary>
    Private Shared Function AppendForXmlField(strFields As Text.StringBuilder, lstOutSelectFieldIDs As List(Of FieldMap.Entry), oField As FieldMap.Entry, strSelectText As String, bEncodeForXml As Boolean, bUseFieldIDsAsKeys As Boolean) As Text.StringBuilder
        If bEncodeForXml Then
            If oField.FieldType.IsAnyOf(enFieldType.enMemo, enFieldType.enString, enFieldType.enAutoCounterXP) Then
                strSelectText = "dbo.EncodeHtml(" & strSelectText & ")"
            End If
        End If
        strFields.AppendFormat("{0}[row!1!{1}] = {2} ", gmstrCommaNewLineTab, If(bUseFieldIDsAsKeys, "_" & oField.FieldID, oField.RealFieldName), strSelectText)
        lstOutSelectFieldIDs.Add(oField)
        Return strFields
    End Function

    ''' <summary>
    ''' returns a string containing the fieldmap export
    ''' </summary>
    Public Function ExportFieldMap(vTables() As String, bOnlyChanged As Boolean) As String
        ' Replication-date columns are included when the sync server check is true or the transfer
        ' server reports version 3.37 or later. A server at 3.36 gets the plain column set.
        Dim bUseDBsReplicationDate As Boolean = clSyncSystem.SyncServerIsMimevelLive OrElse GetXmlTransferServerVersion(False) >= New Version(3, 37)

        Dim lstOutSelectFieldIDs As New List(Of FieldMap.Entry)
        ' Only field-map rows that are flagged as changed or have never been replicated are
        ' exported, under table ID "00".
        Dim strSQL As String = GetExportFieldMapStatement(vTables, "(FL_Changed=1 OR FL_ReplicationDate IS NULL)", bUseDBsReplicationDate, lstOutSelectFieldIDs)
        Return Me.ExecLayer.ExportXml("00", lstOutSelectFieldIDs, strSQL, 0)
    End Function

    ''' <summary>
    ''' returns a string containing the fieldmap export
    ''' </summary>
    Public Function ExportMimevelLiveFieldMap(vTables() As String, changesSinceDate As Date?) As String
        ' Without a date, no filter is applied and every row of the requested tables is exported.
        ' With a date, the >= comparison also re-sends rows stamped exactly at that date. This
        ' variant always includes the replication columns.
        Dim strWhere As String = ""
        If changesSinceDate.HasValue Then
            ' changesSinceDate ist das Replikationsdatum, welches zuletzt in mimevel.live bekannt ist
            ' => alle Feldmapänderungen die „später“ als das Datum von mimevel.live sind, werden angezeigt.
            strWhere = "(FL_ReplicationDate >= " & mdGlobals.DBLayer.SQLDateValue(changesSinceDate.Value) & ")"
        End If

        Dim lstOutSelectFieldIDs As New List(Of FieldMap.Entry)
        Dim strSQL As String = GetExportFieldMapStatement(vTables, strWhere, True, lstOutSelectFieldIDs)
        Return Me.ExecLayer.ExportXmltransferServerXml("00", lstOutSelectFieldIDs, strSQL, 0)
    End Function


    ''' <summary>
    ''' returns a SQL SELECT statement containing the sql statement for the fieldmap export
    ''' </summary>
    Public Function GetExportFieldMapStatement(vTables() As String, strWhereCondition As String, bUseFieldmapReplicationDate As Boolean, lstOutSelectFieldIDs As List(Of FieldMap.Entry)) As String
        Dim strSQL As String = ""
        strSQL = "Select " & vbCrLf &
                    "  Tag=1, Parent=0 ," & vbCrLf &
                    "  [row!1!FL_FieldID] = FL_FieldID, " & vbCrLf &
                    "  [row!1!FL_TableID] = FL_TableID, " & vbCrLf &
                    "  [row!1!FL_FieldType] = FL_FieldType, " & vbCrLf &
                    "  [row!1!FL_Format] = FL_Format, " & vbCrLf &
                    "  [row!1!FL_FriendlyName] = FL_Friendlyname, " & vbCrLf &
                    "  [row!1!FL_Tablename] = FL_Tablename, " & vbCrLf &
                    "  [row!1!FL_FieldName] = FL_FieldName, " & vbCrLf &
                    "  [row!1!FL_Parameters] = FL_Parameters " & vbCrLf

        ' Every exported row is marked Changed = 1 regardless of the stored flag.
        If bUseFieldmapReplicationDate Then
            strSQL &= "," & vbCrLf & "  [row!1!FL_ReplicationDate] =  FL_ReplicationDate, " & vbCrLf & "  [row!1!FL_ModifiedBy] =  FL_ModifiedBy, " & vbCrLf & vbTab & "[row!1!FL_Changed] = 1"
        End If

        strSQL &= vbCrLf & " FROM (" & vbCrLf
        strSQL &= vbTab & vbTab & "SELECT  FL_FieldID, FL_TableID, FL_FieldType, FL_Format, " & vbCrLf
        strSQL &= vbTab & vbTab & vbTab & vbTab & "FL_Friendlyname, FL_Tablename, FL_FieldName, " & vbCrLf
        strSQL &= vbTab & vbTab & vbTab & vbTab & "FL_Parameters = Convert(NTEXT, FL_Parameters) " & vbCrLf

        If bUseFieldmapReplicationDate Then
            strSQL &= vbTab & vbTab & vbTab & vbTab & ", FL_ReplicationDate, FL_ModifiedBy" & vbCrLf
        End If

        strSQL &= "     FROM Config_FL_fieldmap WHERE 1=1 "

        ' Single quotes in table IDs are doubled and null entries become empty strings. Passing
        ' Nothing exports all tables.
        If vTables IsNot Nothing Then strSQL &= " AND FL_TableID IN ('" & String.Join("', '", vTables.Select(Function(s) If(s, "").Replace("'", "''"))) & "')  " & vbCrLf

        If IsNotEmpty(strWhereCondition) Then strSQL &= " AND " & strWhereCondition & vbCrLf

        ' Falls der XML-TS Live, enthält die Fieldmap bereits DL-Felder
        If Not clSyncSystem.SyncServerIsMimevelLive Then
            ' DL-Felder "synthetisch" - Feldmap wird auf dem XML-TS nicht verteilt
            ' DL-Felder
            strSQL &= "UNION ALL " & vbCrLf
            ' For each field row ending in "900", a Deleted row is produced with ID table ID plus
            ' "902" and a name made of the first three characters of the field name plus
            ' "Deleted". For example, "XY_Changed" in table "50" becomes "XY_Deleted" with ID
            ' "50902". It copies that row's field type and replication data.
            strSQL &= vbTab & vbTab & "SELECT  FL_FieldID = FL_TableID + '902', FL_TableID, FL_FieldType, FL_Format = NULL, " & vbCrLf
            strSQL &= vbTab & vbTab & vbTab & vbTab & "FL_Friendlyname = 'Deleted', FL_Tablename, FL_FieldName = LEFT(FL_Fieldname, 3) + 'Deleted', " & vbCrLf
            strSQL &= vbTab & vbTab & vbTab & vbTab & "FL_Parameters = NULL " & vbCrLf

            If bUseFieldmapReplicationDate Then
                strSQL &= vbTab & vbTab & vbTab & vbTab & ", FL_ReplicationDate, FL_ModifiedBy"
            End If
            strSQL &= "     FROM Config_FL_fieldmap  WHERE 1=1 "

            If vTables IsNot Nothing Then strSQL &= " AND FL_TableID IN ('" & String.Join("', '", vTables.Select(Function(s) If(s, "").Replace("'", "''"))) & "')  " & vbCrLf

            strSQL &= " AND FL_FieldID Like '%900'" & vbCrLf

            ' The caller's condition is applied to the source "900" rows as well, so a synthetic
            ' Deleted row appears only when its "900" row qualifies.
            If IsNotEmpty(strWhereCondition) Then strSQL &= " AND " & strWhereCondition & vbCrLf
        End If

        strSQL &= ") Config_FL_Fieldmap" & vbCrLf
        strSQL &= "ORDER BY FL_FieldID"

        mdTracer.Trace("ExportFieldMap", strSQL, "")

        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00000"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00800"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00801"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00802"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00803"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00804"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00805"))
        lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00806"))

        If bUseFieldmapReplicationDate Then
            lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00901"))
            lstOutSelectFieldIDs.Add(mdGlobals.FieldMap.Item("00907"))
        End If

        Return strSQL
    End Function

#End Region ' ExportFunctions

#Region "Public Factories"


    ''' <summary>
    ''' Creates a new independent data block
    ''' </summary>
    ''' <returns>clDataBlock</returns>
    Public Shared Function GetNewDataBlock(ByVal strCreator As String) As clDataBlock
        ' Each call creates a new engine through DataEngineFactory, while every block shares
        ' moCache.
        Return New clDataBlock(DataEngineFactory(strCreator), moCache, strCreator)
    End Function

    ''' <summary>
    ''' Creates a new independent data block
    ''' </summary>
    ''' <returns>clDataBlock</returns>
    Public Function GetNewDataBlock(ByVal strCreator As String, bOpenNewDBConnection As Boolean) As clDataBlock
        ' Without a new connection, the block reuses this engine and is marked IsSharedConnection.
        If bOpenNewDBConnection Then Return New clDataBlock(DataEngineFactory(strCreator), moCache, strCreator)

        Return New clDataBlock(Me, moCache, strCreator) With {.IsSharedConnection = True}
    End Function

    ''' <summary>
    ''' Creates a new independent data block
    ''' </summary>
    ''' <returns>clDataBlock</returns>
    Public Function GetNewDataBlockForDatabase(ByVal strCreator As String, ByVal strConnectionString As String) As clDataBlock
        ' Same as GetNewDataBlock, except that the new engine connects through the given
        ' connection string.
        Return New clDataBlock(DataEngineFactory(strCreator, strConnectionString), moCache, strCreator)
    End Function

#End Region


#Region "RetermineWhereClause"


    ''' <summary>
    ''' lPos is the position of the first sign or digit. "D" followed by a number, such as "d-3",
    ''' becomes today shifted by -3 through ShiftDate. A value with a prefix and a "first" or "last"
    ''' suffix becomes a term date: "Term+1First" shifts CurrentCalcTerm by 1 and takes FirstDate.
    ''' Any other prefix builds a term from the current year, the prefix and "1", then sets it to
    ''' today. Values starting with a digit or sign, or lacking such a suffix, pass through as text.
    ''' </summary>
    Private Shared Function GetParseWhereClauseSQLPart(strFieldID As String, strFieldValue As String, lOperator As enClause_Operator) As String
        Dim objValue As Object = strFieldValue
        Dim lPos As Integer = strFieldValue.IndexOfAny(New Char() {"+"c, "-"c, "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c})
        If lPos = 1 AndAlso strFieldValue.StartsWithCI("D") AndAlso IsNumeric(strFieldValue.Substring(1)) Then
            ' Day => ShiftDate
            objValue = ShiftDate(Date.Today, MakeInt(strFieldValue.Substring(1)))

        ElseIf lPos > 0 Then
            ' Term => CalcTerms
            If strFieldValue.ToLower.EndsWith("first") OrElse strFieldValue.ToLower.EndsWith("last") Then
                Dim oTerm As clCalcTerms
                Dim strCalcPart As String = strFieldValue.Left(lPos).ToUpper
                If strCalcPart.EqualsCI("term") Then
                    oTerm = New clCalcTerms(CurrentCalcTerm, 0)
                Else
                    oTerm = New clCalcTerms(Date.Today.Year.ToString & strCalcPart & "1", 0)
                    oTerm.SetByDate(Date.Today)
                End If
                oTerm.ShiftTerm(MakeInt(strFieldValue.Substring(lPos).ToLower.Replace("first", "").Replace("last", "")))
                objValue = IIf(strFieldValue.ToLower.EndsWith("first"), oTerm.FirstDate, oTerm.LastDate)
            End If
        End If

        Return GetSQLPart(strFieldID, objValue, False, lOperator)
    End Function

    ''' <summary>
    ''' Splits a whereClause in compontents
    ''' </summary>
    ''' <param name="strCondition">String, die die Where-Bedingung enthält</param>
    ''' <returns>Ein String-Array mit den Komponenten der Where-Bedingung</returns>
    Friend Shared Function SplitDomConditionParts(strCondition As String) As String()
        ' das RegexPattern splittet bei +, & und | und bei leereZeilen und Zeilenumbruch Zeichen
        ' Startet ein neuieFeldwert mit einen " (Anführungstriche) wird ab dort bis zum Abschließende " der Inhalt zum vorigen Feld angehängt (incl. der neuen Zeile)
        Dim vParts As String() = clStrUtil.SplitWithDelimAndQuote(strCondition, New Text.RegularExpressions.Regex("((?<field>(\{(([^\}])+)}|[^""\+&|\?\r\n])*)|(?<field>.*?,""([^""]|"""")*)"")([\+&|\?]|(?<rowbreak>\r\n|\n|$))"), """", Nothing)
        Return vParts
    End Function

    ''' <summary>
    ''' Each part must be followed by exactly one delimiter character. Walking the parts, "|" or "?"
    ''' yields " OR " and any other character yields " AND ". For "a|b+c" the result is " OR ", "
    ''' AND " and Nothing for the last part.
    ''' </summary>
    Friend Shared Function GetParseWhereClauseLogics(strWhere As String, arrParts As String()) As String()
        Dim vLogics(arrParts.Length - 1) As String
        Dim iDomCriteriaParseCursor As Integer = 0
        Dim i As Integer
        For i = 0 To arrParts.Length - 2
            iDomCriteriaParseCursor += arrParts(i).Length
            vLogics(i) = If(strWhere.Chars(iDomCriteriaParseCursor) = "|"c OrElse strWhere.Chars(iDomCriteriaParseCursor) = "?"c, " OR ", " AND ")
            iDomCriteriaParseCursor += 1
        Next
        Return vLogics
    End Function

    ''' <summary>
    ''' Needs at least two dom items. Item 1 gives the function and, after "+", an optional row
    ''' count: "tp+10" yields "10". Items from index 2 onward are rejoined with commas. A format tag
    ''' wraps the query in dbo.Fmt with culture "de-DE", and quotes inside the format are doubled.
    ''' </summary>
    Public Shared Function ParseDomStatement(DataBlock As clDataBlock, strDom As String, Optional includeOrderBy As Boolean = True) As String
        ' strDom = "{rqc/20170803123349[datefrom+rqster][dateto+rqster]}" --> die Begrenzungs { } sind optional
        If strDom.StartsWith("{"c) AndAlso strDom.EndsWith("}"c) Then strDom = strDom.Substring(1, strDom.Length - 2)
        Dim oTagHandler As New clTagHandler(strDom)
        Dim vDomItems() As String = oTagHandler.ItemValues("dom")

        ' extract the number of rows if it's a "tp" dom
        Dim strNr As String = If(vDomItems(1).Contains("+"c), vDomItems(1).Split("+"c)(1), Nothing)
        Dim strSql As String = GetSqlFromDom(DataBlock, vDomItems(0), GetDomFunction(vDomItems(1)), strNr, String.Join(",", vDomItems, 2, vDomItems.Length - 2), Nothing, Nothing, True, includeOrderBy)
        If oTagHandler.Exists("format") Then
            strSql = $"Select dbo.Fmt(({strSql}),'{oTagHandler.Item("format").Replace("'", "''")}', 'de-DE')"
        End If

        Return strSql
    End Function

#End Region

End Class
