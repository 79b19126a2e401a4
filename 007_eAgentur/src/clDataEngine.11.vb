' Checks and repairs the database at startup, syncs the Config_FL_Fieldmap table from a fieldmap
' XML document, and provides join lookup, row copying, foreign-key creation and single-field
' registration. CheckBasicSystem runs in stages: schema and collation checks, then making sure the
' fieldmap table has all its columns, then inserting or correcting one row per XML field, and last
' storing the new fieldmap version. GetProducts and GetAccountingMandators keep per-instance
' Static caches that refresh after a minute without calls. Option Compare Text makes the VB string
' operators here (=, <, >) compare without regard to case, character by character, including the
' version strings.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports eAgentur.Fakturierung
Imports System.Collections.Concurrent
Imports OutputPro.Core
Imports System.Xml
Imports System.Xml.Serialization

Imports eAgentur.cards
Imports mimevel.interfaces
Imports mimevel.cluster.base

Partial Public Class clDataEngine
    Implements IDisposable

#Region "Fields"

#End Region

#Region "Constants"
#End Region

#Region "Joining"

    ''' <summary>
    ''' Gets data to join a table identified by strTableID
    ''' </summary>
    ''' <param name="strTableID">TableID of the table to fetch join data for</param>
    ''' <param name="bOnlyTypeZero">If True, only join types 0 are returned</param>
    ''' <param name="strTargetTableID">Optional Alias of targetTable</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJoinData(ByVal strTableID As String, Optional ByVal bOnlyTypeZero As Boolean = False, Optional ByVal strTargetTableID As String = "") As List(Of mdFieldmap.JoinMapEntry)
        ' Each join entry of the table's JoinMap is returned only if it passes both filters below;
        ' the list is newly built on every call.
        Dim ret As New List(Of JoinMapEntry)

        For Each oJM As JoinMapEntry In TableMap.Item(strTableID).JoinMap

            ' With bOnlyTypeZero set, only entries whose UseForUI flag is True pass; without it
            ' every entry passes this test.
            If (bOnlyTypeZero AndAlso oJM.UseForUI) OrElse Not bOnlyTypeZero Then
                ' An empty strTargetTableID accepts every target. Otherwise only joins whose
                ' Table2 equals it pass, compared without regard to case because of Option Compare
                ' Text.
                If strTargetTableID = "" OrElse strTargetTableID = oJM.Table2 Then ret.Add(oJM)
            End If
        Next

        Return ret
    End Function

#End Region

#Region "Identities & Access Management"

    Friend Function GetCurrentOwner(ByVal strTableID As String) As String
        ' Reads the DefaultOwner configured on the table's map entry.
        Return Me.TableMap.Item(strTableID).DefaultOwner
    End Function

    ' Nötig für OwnerFilter
    ' Nötig für MultiMandantenFähigkeit für aktuellen MandantenLogin
    Friend Function GetProducts() As String()
        ' Static locals live as long as this instance, so the array and timestamp persist between
        ' calls and act as a cache.
        Static dtLastCheck As New Date

        Static astrProducts As String()
        ' A cached array is dropped only when more than one minute has passed since the last call.
        If astrProducts IsNot Nothing Then
            Dim ts As TimeSpan = Date.Now.Subtract(dtLastCheck)
            If ts.TotalMinutes > 1 Then astrProducts = Nothing
        End If

        If astrProducts Is Nothing Then

            Dim q As New clSQLQuery(Me)
            ' A single field, grouped, so the query yields one row per distinct value of field
            ' "21000".
            q.AddField("21000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

            ' The result is a two-dimensional array of rows by columns; only column 0 is read
            ' below.
            Dim o As Object(,) = GetListFromQuery(q, False, False, Nothing, True, -1)
            If o IsNot Nothing Then
                ' GetUpperBound(0) is the last row index, so the array gets exactly one slot per
                ' row, e.g. 3 rows give bound 2 and length 3.
                ReDim astrProducts(o.GetUpperBound(0))
                For i As Integer = 0 To astrProducts.Length - 1
                    astrProducts(i) = mdTypes.MakeText(o(i, 0))
                Next
            Else
                ' An empty, non-Nothing array is cached, so a query with no rows is not repeated
                ' on every call within the minute.
                ReDim astrProducts(-1)
            End If
        End If

        ' The timestamp is reset on every call, including cache hits, so the expiry is sliding:
        ' calls at 0:00, 0:50 and 1:40 never exceed one minute apart and keep the same array.
        dtLastCheck = Date.Now

        Return astrProducts
    End Function

    Friend Function GetAccountingMandators() As String()
        ' Same sliding one-minute cache as GetProducts, kept in its own Static locals.
        Static dtLastCheck As New Date

        Static astrAccountingMandators As String()
        If astrAccountingMandators IsNot Nothing Then
            Dim ts As TimeSpan = Date.Now.Subtract(dtLastCheck)
            If ts.TotalMinutes > 1 Then astrAccountingMandators = Nothing
        End If

        If astrAccountingMandators Is Nothing Then

            Dim q As New clSQLQuery(Me)
            ' One grouped field "24000", giving one row per distinct value.
            q.AddField("24000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

            Dim o As Object(,) = GetListFromQuery(q, False, False, Nothing, True, -1)
            If o IsNot Nothing Then
                ' Array length equals the row count because GetUpperBound(0) is the last row
                ' index.
                ReDim astrAccountingMandators(o.GetUpperBound(0))
                For i As Integer = 0 To astrAccountingMandators.Length - 1
                    astrAccountingMandators(i) = mdTypes.MakeText(o(i, 0))
                Next
            Else
                ' An empty array is cached, so no rows does not trigger a new query until the
                ' cache expires.
                ReDim astrAccountingMandators(-1)
            End If
        End If

        dtLastCheck = Date.Now

        Return astrAccountingMandators
    End Function

#End Region

#Region "Database Initialization"

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function mSqlEscape(ByVal s As String) As String
        Return If(s, "").Replace("'", "''")
    End Function

    Public Sub CheckBasicSystem(ByVal oXmlFieldMap As XmlDocument, ByVal bForceCheckFieldMap As Boolean, Optional ByVal oProgress As clProgressCallback = Nothing)

        'DB Schema prüfen
        Try

            ' Each row returned is one table in an unexpected schema; column 0 and column 1 are
            ' joined as "[col0].col1" lines for the message.
            Dim sql As String = DBLayer.SQL_CHECK_TABLE_SCHEMA
            mdTracer.Trace("CheckBasicSystem", sql, "")

            Dim strWrongSchema As String = ""
            Using rr As IDataReader = ExecLayer.ExecuteDataReader(sql, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
                While rr.Read
                    strWrongSchema &= "[" & rr.GetString(0) & "]." & rr.GetString(1) & vbCrLf
                End While

            End Using


            ' A wrong schema only produces an error message; the method goes on with the remaining
            ' checks.
            If Not String.IsNullOrEmpty(strWrongSchema) Then
                mdTools.ShowError(Nothing, mdGlobals._TF("Es wurden Tabellen mit falschem DB-Schema gefunden.
Bitte kontaktieren Sie den ixbeRen-Support:
{0}", New Object() {strWrongSchema}), strWrongSchema, Nothing, Nothing)
            End If

            Dim sqlCollation As String = DBLayer.SQL_CHECK_TABLE_COLLATION
            mdTracer.Trace("CheckBasicSystem", sqlCollation, "")

            Dim dicCollations As New Dictionary(Of String, Integer)
            Using rr As IDataReader = ExecLayer.ExecuteDataReader(sqlCollation, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
                While rr.Read
                    ' The indexer assignment stores one count per collation name, so a repeated
                    ' name overwrites rather than throws.
                    dicCollations.Item(rr.GetString(0)) = rr.GetInt32(1)
                End While
            End Using

            ' A single collation is accepted whatever it is; two or more distinct names, e.g. one
            ' with 500 columns and one with 3, produce a message listing each with its count.
            If dicCollations.Count > 1 Then
                Dim sWrongCollation As String = ""
                For Each kvp As KeyValuePair(Of String, Integer) In dicCollations
                    sWrongCollation += _TF("Collation: {0}, Anzahl Spalten: {1}", kvp.Key, kvp.Value) + vbCrLf
                Next

                mdTools.ShowError(Nothing, mdGlobals._TF("Es wurden Spalten unterschiedlicher Collation gefunden. Die StandardCollation von mimevel ist {0}
Bitte kontaktieren Sie den ixbeRen-Support:
{1}", "Latin1_General_CI_AS", sWrongCollation), sWrongCollation, Nothing, Nothing)
            End If

        Catch ex As Exception
            ' Failures in the schema and collation checks are shown but do not stop the fieldmap
            ' sync below.
            mdTools.ShowError(ex, "", True)
        End Try


        'FieldMap prüfen und ggf reparieren
        Dim alSoftwareToFix As New List(Of enSoftware)
        ' These stay Nothing when bForceCheckFieldMap is set or DBProps is missing, which makes
        ' every comparison below choose to fix.
        Dim sMinimumFieldmapVersionNeeded As String = Nothing
        Dim sFieldmapVersionXP As String = Nothing
        Dim sFieldmapVersionAE As String = Nothing
        If Not bForceCheckFieldMap AndAlso mdGlobals.Settings.DBProps IsNot Nothing Then
            sFieldmapVersionXP = mdGlobals.Settings.DBProps.FieldmapVersionIxbeRen.Value
            sFieldmapVersionAE = mdGlobals.Settings.DBProps.FieldmapVersionDalmeRia.Value
            ' The larger of the two stored versions, as decided by mdTools.Max.
            sMinimumFieldmapVersionNeeded = mdTools.Max(New String() {sFieldmapVersionXP, sFieldmapVersionAE})
        End If
        ' The value attribute of the first version element; the null-conditional operators yield
        ' Nothing when the element or attribute is absent.
        Dim sNewFieldmapVersion As String = oXmlFieldMap.SelectSingleNode("//version")?.Attributes("value")?.Value
        If sNewFieldmapVersion.IsNotEmpty Then
            ' Common tables are rechecked when the XML version is above the higher stored version.
            If sMinimumFieldmapVersionNeeded Is Nothing OrElse sMinimumFieldmapVersionNeeded < sNewFieldmapVersion Then
                alSoftwareToFix.Add(enSoftware.enCommon)
            End If

            ' Product-specific tables are rechecked against that product's own stored version;
            ' enMimevelLive checks both products.
            Select Case mdGlobals.Software
                Case enSoftware.enIxbeRen
                    If sMinimumFieldmapVersionNeeded Is Nothing OrElse sFieldmapVersionXP < sNewFieldmapVersion Then
                        alSoftwareToFix.Add(enSoftware.enIxbeRen)
                    End If
                Case enSoftware.enMimevelLive
                    If sMinimumFieldmapVersionNeeded Is Nothing OrElse sFieldmapVersionXP < sNewFieldmapVersion Then
                        alSoftwareToFix.Add(enSoftware.enIxbeRen)
                    End If
                    If sMinimumFieldmapVersionNeeded Is Nothing OrElse sFieldmapVersionAE < sNewFieldmapVersion Then
                        alSoftwareToFix.Add(enSoftware.enDalmeRia)
                    End If
                Case enSoftware.enDalmeRia
                    If sMinimumFieldmapVersionNeeded Is Nothing OrElse sFieldmapVersionAE < sNewFieldmapVersion Then
                        alSoftwareToFix.Add(enSoftware.enDalmeRia)
                    End If
                Case Else
                    mdTools.ShowError("unknown software type " & CStr(CInt(mdGlobals.Software)))
            End Select
        Else
            ' Without a version in the XML there is nothing to compare, so all three groups are
            ' processed.
            alSoftwareToFix.Add(enSoftware.enCommon)
            alSoftwareToFix.Add(enSoftware.enIxbeRen)
            alSoftwareToFix.Add(enSoftware.enDalmeRia)
        End If

        ' The fieldmap table is brought up to date first, because every read and write below
        ' depends on its columns.
        Dim oFieldmapTM As mdFieldmap.TableMap.Entry = mdFieldmap.FieldmapTable()
        Try

            Using oAlterTableTransaction As clAlterTablesTransaction = Me.BeginAlterTable(oFieldmapTM.SQLTableName, Nothing)


                mdGlobals.StartupProgress.NotifyStatus(String.Format("Checking table {0}", oFieldmapTM.SQLTableName))
                mdTracer.TraceInfo(String.Format("Checking table {0}", oFieldmapTM.SQLTableName))
                ' One cache is shared by all AddOrChangeField calls of this loop.
                Dim cache As New clCheckFieldExistsCache
                For Each oFME As mdFieldmap.FieldMap.Entry In oFieldmapTM.FieldMap.Values
                    oAlterTableTransaction.AddOrChangeField(oFME, False, Nothing, cache)
                Next
                ' Adds a non-unique index on FL_FieldID only if the table exists and has no index
                ' on that column yet.
                If Me.GetIfTypeIsTable("Config_FL_Fieldmap", False) Then
                    If Me.GetIndizesFromTable("Config_FL_Fieldmap", "FL_FieldID", False, False).Count = 0 Then
                        oAlterTableTransaction.AddIndex("Config_FL_Fieldmap", New ArrayList(New String() {"FL_FieldID"}), False)
                    End If
                End If

            End Using

        Catch ex As Exception
            ' Any failure while preparing the fieldmap table is recorded and ends the method, so
            ' no rows are synced and no version is stored.
            mdGlobals.StartUpInfo.AddStartUpError("UpdateFieldMap", ex.Message)
            Dim sMsg As String = _T("", Nothing)
            mdGlobals.StartUpInfo.AddStartUpError("UpdateFieldMap", sMsg)
            mdTools.ShowError(ex, sMsg, True)
            Exit Sub
        End Try

        ' Existing rows keyed by field ID; below, index 1 of each value is read as the field type
        ' and index 2 as the table name, matching the SELECT order.
        Dim odicOldFieldmapIDs As Dictionary(Of String, Object()) = Me.GetCollectionFromQuery("SELECT FL_FieldID, FL_FieldType, FL_TableName FROM Config_FL_Fieldmap ORDER BY FL_FieldID")

        ' The original message is kept so the percent suffix replaces, rather than adds to, the
        ' previous one.
        Dim sMessage As String = If(oProgress Is Nothing, "", oProgress.Message)
        Dim iTableCount As Integer = oXmlFieldMap.GetElementsByTagName("Table").Count
        Dim iTc As Integer = 0
        For Each oTable As XmlNode In oXmlFieldMap.GetElementsByTagName("Table")

            'prüfen op Table in OM vorhanden ist
            Dim ts As String = oTable.Attributes.ItemOf("ID").Value
            Dim rn As String = oTable.Attributes.ItemOf("RealName").Value
            ' A table is processed only when its Software attribute maps to one of the groups
            ' chosen above.
            If alSoftwareToFix.Contains(CType(mdTypes.MakeInt(oTable.Attributes.ItemOf("Software")?.GetValueOrDefault(Nothing)), enSoftware)) Then

                If Not oTable.Attributes.ItemOf("Deprecated") Is Nothing Then
                    If (mdTypes.MakeBool(oTable.Attributes.ItemOf("Deprecated").Value)) Then
                        ' A deprecated table is skipped only when no stored field ID begins with
                        ' its table ID; once it has stored fields it is still processed.
                        If (Not (odicOldFieldmapIDs.Keys.Where(Function(x) x.StartsWith(ts)).Any)) Then
                            Continue For
                        End If
                    End If
                End If

                If oProgress IsNot Nothing Then
                    iTc += 1
                    ' Counts processed tables against all Table elements, e.g. the 3rd of 12 shows
                    ' CInt(25.0) = 25%.
                    oProgress.Message = sMessage + " (" + CStr(CInt(iTc / iTableCount * 100.0)) + "%)"
                End If

                For Each oField As XmlNode In oTable.ChildNodes
                    If oField.Name = "Field" Then
                        Dim sFieldID As String = oField.Attributes.ItemOf("ID").Value
                        Dim iType As enFieldType = CType(mdTypes.MakeInt(oField.Attributes.ItemOf("Type").Value), enFieldType)
                        Dim iSize As Integer = mdTypes.MakeInt(oField.Attributes.ItemOf("Size")?.Value)
                        Dim sFormat As String = oField.Attributes.ItemOf("Format").Value
                        Dim sFriendlyName As String = oField.Attributes.ItemOf("FriendlyName").Value
                        Dim sFieldName As String = oField.Attributes.ItemOf("RealName").Value
                        ' Parameters are quote-escaped here, which is why the INSERT below uses
                        ' this value without mSqlEscape.
                        Dim sParameters As String = If(oField.Attributes.ItemOf("Parameters") Is Nothing, "", oField.Attributes.ItemOf("Parameters").Value.Replace("'", "''"))
                        Dim bDeprecated As Boolean = mdTypes.MakeBool(If(oField.Attributes.ItemOf("Deprecated") Is Nothing, "False", oField.Attributes.ItemOf("Deprecated").Value))
                        Dim sGroup As String = oField.Attributes.ItemOf("Group")?.Value
                        ' The user ID, or the system owner before login, with ";fieldmap.xml"
                        ' appended to mark where the change came from.
                        Dim sModifiedBy As String = If(mdGlobals.User IsNot Nothing, mdGlobals.User.UserID, constSystemOwner) + ";fieldmap.xml"

                        ' A field ID must start with its table's ID, e.g. "12034" under table
                        ' "12"; a mismatch is only shown and the field is still processed.
                        If sFieldID.Left(2) <> ts Then
                            mdTools.ShowError(_TF("ACHTUNG! Fehler in FieldMap.xml: Die FieldID {0} passt nicht zur Tabelle {1}", sFieldID, ts))
                        End If

                        'falls die SpaltenID bereits im OM vorhanden ist, prüfen, ob Fieldtyp des OM mit Feldtyp der FieldMap.xml übereinstimmt
                        If odicOldFieldmapIDs.ContainsKey(sFieldID) Then
                            Dim iFieldTypeInOM As enFieldType = CType(mdTypes.MakeInt(odicOldFieldmapIDs.Item(sFieldID)(1)), enFieldType)

                            If iType <> iFieldTypeInOM Then
                                ' The stored type is overwritten unless the XML says String and
                                ' the database already holds Memo, so a Memo is kept in that one
                                ' case.
                                If iType <> enFieldType.enString OrElse iFieldTypeInOM <> enFieldType.enMemo Then
                                    ' Called before every write to Config_FL_Fieldmap in this
                                    ' method.
                                    RequiresFieldmapChangeRight()
                                    Dim sqlUpdate As String = "UPDATE Config_FL_Fieldmap SET FL_FieldType = '" & CStr(CInt(iType)) & "' WHERE FL_FieldID = '" & mSqlEscape(sFieldID) & "'"
                                    mdTracer.Trace("CheckBasicSystem", sqlUpdate, "")
                                    ExecLayer.Execute(sqlUpdate, True, -1, True)
                                    ' The part after the two-character table ID is compared as
                                    ' text; IDs in the 900 to 999 range, such as "12950", are
                                    ' updated without a log entry.
                                    If Not mdTools.Between(sFieldID.Substring(2), "900", "999") Then
                                        mdLogger.LogInfo("clDataEngine.CheckBasicSystem", _TF("Der Feld-Typ des Feldes '{0}' (Feld-ID {1}) der Tabelle {2} wurde in der Feldliste von {3} auf {4} umgestellt.", sFriendlyName, sFieldID, oTable.Attributes.ItemOf("RealName").Value, mdTools.GetDescription(iFieldTypeInOM), mdTools.GetDescription(iType)), Nothing)
                                    End If
                                End If
                            End If

                            Dim sRealNameInOM As String = mdTypes.MakeText(odicOldFieldmapIDs.Item(sFieldID)(2))
                            ' A different stored table name is only recorded as a startup error,
                            ' which later stops the version from being stored.
                            If Not rn.EqualsCI(sRealNameInOM) Then
                                mdGlobals.StartUpInfo.AddStartUpError("DBInit / CheckBasicSystem", String.Format("Falscher Tabellenname in Fieldmap '{0}' statt '{1}' bei FieldID {2}. Eventuell wurde die Tabelle umbenannt. Bitte vom mimevel Support korrigieren lassen.", sRealNameInOM, rn, sFieldID))
                            End If

                        ElseIf Not bDeprecated Then
                            ' The table name of the table's "000" row, e.g. "12000" for table
                            ' "12", takes precedence over the XML RealName, so new fields follow
                            ' the name already in the database.
                            Dim sTableNameForInsert As String = If(odicOldFieldmapIDs.ContainsKey(ts & "000"), mdTypes.MakeText(odicOldFieldmapIDs.Item(ts & "000")(2)), rn)
                            RequiresFieldmapChangeRight()
                            ' New rows are owned by 'System', not deprecated, flagged changed and
                            ' have no replication date.
                            Dim sqlInsert As String = "INSERT INTO Config_FL_Fieldmap (FL_FieldID, FL_Owner, FL_Deprecated, FL_TableID, FL_FieldType, FL_Format, FL_FriendlyName, FL_FieldName, FL_TableName, FL_Parameters, FL_Group, FL_ModifiedBy, FL_ReplicationDate, FL_Changed) VALUES ('" + mSqlEscape(sFieldID) + "', 'System', 0, '" + mSqlEscape(ts) + "', '" + CStr(CInt(iType)) + "', '" + mSqlEscape(sFormat) + "', '" + mSqlEscape(sFriendlyName) + "', '" + mSqlEscape(sFieldName) + "', '" + mSqlEscape(sTableNameForInsert) + "', '" + sParameters + "', '" + mSqlEscape(sGroup) + "', '" + mSqlEscape(sModifiedBy) + "', NULL, 1)"
                            mdTracer.Trace("CheckBasicSystem", sqlInsert, "")
                            ExecLayer.Execute(sqlInsert, True, -1, False)
                        End If

                    End If
                Next
            End If

        Next

        ' The error list is global, so errors from earlier startup steps also stop the version
        ' update; the sync then runs again on the next start.
        If mdGlobals.StartUpInfo.StartUpErrors.Count > 0 Then
            mdTracer.Trace("Errors in CheckBasicSystem. Exiting." + vbCrLf + String.Join(vbCrLf, mdGlobals.StartUpInfo.StartUpErrors), "", "")
            Exit Sub
        End If

        ' A stored version is only raised, never lowered, and only for the products belonging to
        ' the current software.
        If sNewFieldmapVersion.IsNotEmpty AndAlso Settings.DBProps IsNot Nothing Then
            Select Case Software
                Case enSoftware.enIxbeRen
                    If sNewFieldmapVersion > sFieldmapVersionXP Then 'for not corrupting DB, and for this version it is not necessary
                        Settings.DBProps.FieldmapVersionIxbeRen.Value = sNewFieldmapVersion
                    End If
                Case enSoftware.enMimevelLive
                    If sNewFieldmapVersion > sFieldmapVersionXP Then 'for not corrupting DB, and for this version it is not necessary
                        Settings.DBProps.FieldmapVersionIxbeRen.Value = sNewFieldmapVersion
                    End If
                    If sNewFieldmapVersion > sFieldmapVersionAE Then 'for not corrupting DB, and for this version it is not necessary
                        Settings.DBProps.FieldmapVersionDalmeRia.Value = sNewFieldmapVersion
                    End If
                Case enSoftware.enDalmeRia
                    If sNewFieldmapVersion > sFieldmapVersionAE Then 'for not corrupting DB, and for this version it is not necessary
                        Settings.DBProps.FieldmapVersionDalmeRia.Value = sNewFieldmapVersion
                    End If
            End Select
        End If

    End Sub


#End Region

    Public Function CheckTableID(strTableID As String) As Boolean
        ' True when the table ID is a key of this instance's TableMap.
        Return Me.TableMap.ContainsKey(strTableID)
    End Function


    ''' <summary>
    ''' The result code follows from two CheckUniqueID calls: True before the copy means the new ID
    ''' is free, and True after it means no row was stored.
    ''' </summary>
    Public Function CopyData(ByVal DataBlock As clDataBlock, oCurrentID As clRowIdentifier, oNewID As clRowIdentifier, Optional bCopyCreatedFields As Boolean = False) As Integer
        'return 0: Operation successful
        'return 1: New Key exists Already
        'return 2: Operation failed
        If Me.CheckUniqueID(oNewID) = True Then
            Dim OriginRow As clRowData = DataBlock.GetRow(oCurrentID, True, False)
            ' The clone is made for the new key, then given the full new identifier.
            Dim CopiedRow As clRowData = OriginRow.CloneForAddNew(oNewID.Key)
            CopiedRow.Identifier = oNewID
            ' Only when requested are the original creation time and creator carried over to the
            ' copy.
            If bCopyCreatedFields Then
                CopiedRow.Created = OriginRow.Created
                CopiedRow.CreatedBy = OriginRow.CreatedBy
            End If

            Me.AddNewData(DataBlock, CopiedRow, Nothing, Nothing)

            ' The table's cache is emptied before the second CheckUniqueID call.
            Me.EmptyCache(New String() {CopiedRow.Table.TableID})

            If Me.CheckUniqueID(oNewID) = True Then
                Return 2
            Else
                Return 0
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' After a Yes/No prompt, every join of every table gets a foreign key over two columns, the
    ''' joined field plus the owner field.
    ''' </summary>
    Public Sub CreateForeignKeyConstraints()

        If MsgBox(_T("", Nothing), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then Exit Sub

        For Each oTM As mdFieldmap.TableMap.Entry In Me.TableMap.Values

            ' Placeholders: {0} and {1} are the two SQL table names, {2} and {3} the joined
            ' fields, {4} and {5} the owner fields; the constraint is named after the two joined
            ' fields.
            Dim strQuery As String = "ALTER TABLE dbo.{0} ADD CONSTRAINT FK_{2}_{3} FOREIGN Key({2}, {4}) REFERENCES dbo.{1}({3}, {5})"

            For Each oJE As JoinMapEntry In oTM.JoinMap

                ' Each join has its own Try, so a failed constraint is shown and the loop goes on
                ' with the next join.
                Try
                    Dim oATT As New clAlterTablesTransaction(Me)


                    Dim oFieldmap As mdFieldmap.FieldMap.Entry
                    Dim oFieldmap2 As mdFieldmap.FieldMap.Entry
                    oFieldmap = Me.FieldMap(oJE.Field1)
                    oFieldmap2 = Me.FieldMap(oJE.Field2)

                    'FieldTypen vereinheitlichen (in alles ID-Felder)
                    Me._ChangeFieldType(oATT, oFieldmap.Table.SQLTableName, oFieldmap.RealFieldName, oFieldmap2.FieldID, oFieldmap2.FieldType, True, False, oFieldmap.Size)

                    oFieldmap = Me.FieldMap(oJE.Owner1)
                    oFieldmap2 = Me.FieldMap(oJE.Owner2)
                    ' The owner column gets Owner2's type and Owner2's size.
                    Me._ChangeFieldType(oATT, oFieldmap.Table.SQLTableName, oFieldmap.RealFieldName, oFieldmap2.FieldID, oFieldmap2.FieldType, True, True, oFieldmap2.Size)

                    ' The table ID is prefixed as an SQL comment so the statement can be
                    ' recognized in traces.
                    Dim strAddConstraint As String = "/* " + oTM.TableID + " */ " + String.Format(strQuery, Me.TableMap.Item(oJE.Table1).SQLTableName, Me.TableMap.Item(oJE.Table2).SQLTableName,
                                                                                                                   Me.FieldMap.Item(oJE.Field1).RealFieldName, Me.FieldMap.Item(oJE.Field2).RealFieldName,
                                                                                                                   Me.FieldMap.Item(oJE.Owner1).RealFieldName, Me.FieldMap.Item(oJE.Owner2).RealFieldName)

                    Me.ExecLayer.Execute(strAddConstraint, True, -1, True)
                Catch ex As Exception
                    mdTools.ShowError(ex, Nothing, True)
                End Try

            Next
        Next

    End Sub

    Protected Sub _AddFieldmapField(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strFieldID As String, ByVal strFriendlyName As String, ByVal strRealFieldName As String, ByVal strTableID As String, ByVal strTableName As String, ByVal lFType As Integer, ByVal strFFormat As String, Optional ByVal strFParameter As String = "", Optional dtReplicationDate As Date? = Nothing, Optional ByVal bChanged As Boolean = True, Optional strModifiedBy As String = Nothing, Optional strGroup As String = "")
        ' Both IDs are required because they become the row key and the database column name.
        If strFieldID.IsEmpty() Then Throw New ArgumentException("Argument must not be null or empty", "strFieldID")
        If strRealFieldName.IsEmpty() Then Throw New ArgumentException("Argument must not be null or empty", "strRealFieldName")

        Dim oTM As mdFieldmap.TableMap.Entry = Me.TableMap(strTableID)
        Dim oFM As New mdFieldmap.FieldMap.Entry(strFieldID, strRealFieldName, CType(lFType, enFieldType), oTM, Nothing, Nothing, Nothing, Nothing, Nothing)
        oFM.FieldFormat = strFFormat
        oFM.FriendlyName = strFriendlyName
        oFM.Parameters = strFParameter
        oFM.ModifiedBy = strModifiedBy
        oFM.Group = strGroup
        oFM.ReplicationDate = dtReplicationDate
        ' The column is created or changed in the database before its metadata row is inserted.
        Me._AddOrChangeField(oAlterTableTransaction, oFM, True, Nothing, Nothing)
        Me.RequiresFieldmapChangeRight()
        ' Optional columns are appended only when a value exists, in the same order in the column
        ' and value lists; parameters are stored encoded with mdDeEncode.Encode and then
        ' quote-escaped.
        Dim q As String = "INSERT INTO Config_FL_Fieldmap (FL_FieldID, FL_Owner, FL_TableID, FL_FieldType, FL_Format, FL_FriendlyName, FL_FieldName, FL_TableName, FL_Parameters, FL_Changed" +
                           If(dtReplicationDate.HasValue, ", FL_ReplicationDate", "") +
                           If(strGroup.IsNotEmpty, ", FL_Group", "") +
                        ") " + vbCrLf +
                        "VALUES (" +
                            "'" + mSqlEscape(strFieldID) + "', " +
                            "'" + mSqlEscape(oFM.Owner) + "', " +
                            "'" + mSqlEscape(strTableID) + "', " +
                            "'" + CStr(lFType) + "', " +
                            "'" + mSqlEscape(strFFormat) + "', " +
                            "'" + mSqlEscape(strFriendlyName) + "', " +
                            "'" + mSqlEscape(strRealFieldName) + "', " +
                            "'" + mSqlEscape(strTableName) + "', " +
                            "'" + mSqlEscape(mdDeEncode.Encode(strFParameter)) + "', " +
                            CStr(If(bChanged, 1, 0)) +
                            If(dtReplicationDate.HasValue, ", " + DBLayer.SQLDateValue(dtReplicationDate), "") +
                            If(strGroup.IsNotEmpty, ", " + DBLayer.SQLStringValue(strGroup), "") + ")"
        Me.ExecLayer.Execute(q, True, -1, False)

        ' The entry is added to the in-memory maps only if absent, so a repeated call does not
        ' register it twice there.
        If Not Me.FieldMap.ContainsKey(strFieldID) Then
            Me.FieldMap.AddEntry(oFM)
            oTM.Fields.Add(oFM)
        End If


        ' Fields that are not default fields get a Touch on the row with their field ID in table
        ' "00".
        If Not mdGlobals.FieldMap.IsDefaultField(oFM.FieldID) Then
            Touch(oAlterTableTransaction.Datablock, New clRowIdentifier(oFM.FieldID, mdGlobals.TableMap("00")), Nothing)
        End If

        ' A change event is logged only when the transaction has a data block and the engine has
        ' finished starting.
        If oAlterTableTransaction.Datablock IsNot Nothing And clSystemBoot.IsDataEngineInitialized Then
            Dim oID As New clRowIdentifier(oFM.FieldID, constSystemOwner, mdFieldmap.FL.Table())
            ' The fieldmap row is read back by field ID under the system owner, and the executed
            ' INSERT is put first inside a Changes element.
            Dim oEle As XElement = XElement.Parse(oAlterTableTransaction.Datablock.GetRow(oID, False, False).ToXML(True, True, False, False, False, True, Nothing, True, False))
            oEle.AddFirst(<Changes><%= q %></Changes>)
            clDataChangeEvent_Logger.LogEvent(oAlterTableTransaction.Datablock, oID, clDataChangeEventMgr.enChangeEventMessageType.AddNew, GetUsernameForLogging(Nothing), Nothing, oEle.ToString(), Date.MinValue, Nothing)
        End If


    End Sub

End Class
