Option Compare Text
Imports eAgentur.Fehlermeldungen
Imports System.Data.Common
Imports DBA = System.Data.Common
Imports mimevel.common
Imports System.Text.RegularExpressions

Partial Public Class clDataEngine
    Implements IDisposable

#Region "Protected Attributes"
#End Region

#Region "Public Members"

    ''' <summary>
    ''' Führt die Abfrage strSQL durch und gibt die Einträge als Dictionary zurück. Die Key-Werte sind die Ergebnisse des ersten Feldes und je nach Ausgabeformatierung in den Spaltendefinitionen der DataBlock befindet sich im
    ''' Value entweder nur ein Wert oder, wenn mehrere Felder zurückgegeben werden, ein Array vom Typ <see cref="Object()"/>
    ''' </summary>
    ''' <param name="strSQL">Die Abfrage, die implizit bei Selects FOR BROWSE hinzugefügt bekommt, um update-locks zu verhindern</param>
    ''' <returns>Ein Dictionary</returns>
    Public Function GetCollectionFromQuery(strSQL As String) As Generic.Dictionary(Of String, Object())

        Dim drReader As DbDataReader
        Dim dctRet As New Generic.Dictionary(Of String, Object())

        drReader = ExecLayer.ExecuteDataReader(strSQL, Nothing, Nothing, True, True)

        If drReader IsNot Nothing Then
            Try
                While drReader.Read()
                    Dim intMaximum As Integer = drReader.FieldCount - 1
                    Dim arrResults(0 To intMaximum) As Object
                    For i As Integer = 0 To intMaximum
                        arrResults(i) = drReader(i)
                    Next
                    ' Keys come from the first column via MakeText, and the stored array holds the
                    ' whole row, including that first column. A duplicate key makes Add throw. It
                    ' is rethrown with the key text appended so the offending value is visible.
                    Try
                        dctRet.Add(MakeText(arrResults(0)), arrResults)
                    Catch ex As ArgumentException
                        Throw New ArgumentException(ex.Message & ": " & MakeText(arrResults(0)), ex)
                    End Try
                End While
            Finally
                drReader.Close()
            End Try
        End If

        GetCollectionFromQuery = dctRet

    End Function

    Public Shared Function GetRowDataList(oDataBlock As clDataBlock, strSQL As String, ParamArray arrParameters() As DbParameter) As Generic.List(Of clRowData)
        ' This runs on the data engine of the given block.
        Return oDataBlock.GetDataEngine.GetRowDataList(strSQL, arrParameters)
    End Function

    ''' <summary>
    ''' Führt die Abfrage strSQL durch und gibt die Einträge als Liste von <see cref="clRowData"/>-Objekten zurück.
    ''' </summary>
    ''' <param name="strSQL">Die SQL-Query</param>
    ''' <returns>Eine Liste von <see cref="clRowData"/></returns>
    Public Function GetRowDataList(strSQL As String, Optional arrParameters() As DbParameter = Nothing, Optional bThrowExceptions As Boolean = True, Optional bTrace As Boolean = True) As Generic.List(Of clRowData)

        Dim bl As New Generic.List(Of clRowData)

        Using drReader As DbDataReader = GetDataReaderFromQuery(strSQL, arrParameters, bThrowExceptions, bTrace)

            ' A reader of Nothing gives an empty list, the same as a query with no rows.
            If drReader Is Nothing Then Return bl

            Do While (drReader.Read())
                bl.Add(New clRowData(drReader))
            Loop

            drReader.Close()

        End Using

        Return bl

    End Function

    Public Shared Function GetHierarchicalRowDataList(DataBlock As clDataBlock, strSQL As String) As Generic.List(Of clRowData)

        'Liste erzeugen, die schlussendlich zurückgegeben wird
        Dim blist_Rückgabe As New Generic.List(Of clRowData)
        'eine Liste aller Abfragenobjekt-IDs aufbauen (wird später hierarchisch angeordnet)
        Dim blist_ABO_ID As New Generic.List(Of Generic.List(Of mdFieldmap.FieldMap.Entry))
        'Verweis auf das nächsthöhere Objekt, muss initialisiert werden 
        Dim int_NABO_ID As Integer = -1
        'Die Namen der Felder checken
        Dim strInvalidFields As Generic.List(Of String) = Nothing
        'Abfrage durchführen
        Using drReader As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(strSQL)
            'Gibt bei den Abfrageobjekt-IDs an, welches ZeilenObjekt an welcher Stelle eingetragen wurden, wird bei einem FolgeABO hochgestuft
            For i As Integer = 0 To drReader.FieldCount - 1
                ' Every column is looked up before anything is thrown, so the exception below
                ' names all unknown columns at once, not just the first one.
                Dim oEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.FieldbyRealName(drReader.GetName(i))
                If oEntry Is Nothing Then
                    If strInvalidFields Is Nothing Then strInvalidFields = New Generic.List(Of String)
                    strInvalidFields.Add(drReader.GetName(i))
                End If

                ' Columns are grouped into consecutive runs by table. The first column opens group
                ' 0, and a column whose TableID differs from the first entry of the current group
                ' opens the next group. The query must therefore list each table's fields
                ' together, with the parent table first. A table that reappears after another
                ' table starts a new level instead of joining its earlier group.
                If int_NABO_ID = -1 Then
                    int_NABO_ID = 0
                ElseIf oEntry IsNot Nothing AndAlso blist_ABO_ID(int_NABO_ID)(0).TableID <> oEntry.TableID Then
                    int_NABO_ID += 1
                End If
                If blist_ABO_ID.Count = int_NABO_ID Then blist_ABO_ID.Add(New Generic.List(Of mdFieldmap.FieldMap.Entry))
                blist_ABO_ID(int_NABO_ID).Add(oEntry)
            Next
            If strInvalidFields IsNot Nothing Then
                Throw New mdGlobals.clLocalizedException("Interner Fehler in der Funktion GetHierarchicalRowDataList: Die SQL-Abfrage liefert als Ergebnis die Felder {0}, die jedoch nicht in der FieldMap vorhanden sind." & vbNewLine & "Bitte kontaktieren Sie den Vendora-Support zur Behebung", String.Join(", ", strInvalidFields))
            End If


            'Hilfsarrays
            Dim arrObjectLine(0 To blist_ABO_ID.Count - 1) As clRowData
            Dim arrSubObjects(0 To blist_ABO_ID.Count - 1) As clRowData
            Dim arrObjectLineData(0 To drReader.FieldCount - 1) As Object

            'Zeilendaten durchgehen 
            Do While drReader.Read
                drReader.GetValues(arrObjectLineData)

                'Vorgeben: An Startposition
                Dim iFieldPosOffset = 0
                ' Each row is walked from the top level again. arrObjectLine keeps the current
                ' object per level across rows, and that is how consecutive rows with the same
                ' identifier merge into one object.
                int_NABO_ID = 0 ' An Startposition
                'Objekte speichern
                For Each listABO_ID In blist_ABO_ID
                    ' Die richtige Anzahl an Daten aus dem Array ausschneiden
                    Dim dataPerABO(listABO_ID.Count - 1) As Object
                    ' Each group takes the next Count values of the row, in column order. Example:
                    ' columns A.x, A.y, B.x, B.y, B.z give groups of 2 and 3, so the first group
                    ' copies values 0 to 1 and the second copies values 2 to 4.
                    Array.Copy(arrObjectLineData, iFieldPosOffset, dataPerABO, 0, listABO_ID.Count)
                    iFieldPosOffset += listABO_ID.Count
                    'Diese Abfragenobjekt-ID in ein Datenobjekt umsetzen und speichern
                    arrSubObjects(int_NABO_ID) = New clRowData(listABO_ID, dataPerABO)
                    Dim oData As clRowData = arrSubObjects(int_NABO_ID)
                    'Objekthierachie aufbauen
                    If oData.IsEmpty = False Then
                        'Objekt eintragen
                        If arrObjectLine(int_NABO_ID) Is Nothing OrElse arrObjectLine(int_NABO_ID).Identifier <> oData.Identifier Then
                            'Zweig erstellen oder erneuern
                            arrObjectLine(int_NABO_ID) = oData
                            ' A level gets a new object only when its identifier differs from the
                            ' previous object at that level. At the top level the new object goes
                            ' into the result. At other levels it is attached to the current
                            ' object one level up, which must already have been set by an earlier
                            ' group of this row or by a previous row.
                            If int_NABO_ID = 0 Then
                                'Zweig oberste Ebene; eintragen in Liste
                                blist_Rückgabe.Add(arrSubObjects(int_NABO_ID))
                                ' A new top-level object clears all deeper levels. A child whose
                                ' identifier happens to equal one under the previous parent is
                                ' therefore still created anew under the new parent.
                                For i As Integer = 1 To blist_ABO_ID.Count - 1
                                    'Hinterherziehen, da neue Eltern-Objekte -> auch neues Subobjekt
                                    arrObjectLine(i) = Nothing
                                Next
                            Else
                                'Zweig eintragen
                                arrObjectLine(int_NABO_ID - 1).SubRows.Add(arrSubObjects(int_NABO_ID))
                            End If
                        End If
                        'int_NABO_ID an die richtige Stelle verschieben
                        mdTools.Inc(int_NABO_ID, 1)
                    End If
                Next
            Loop
        End Using
        'Neue Liste zurückgeben
        Return blist_Rückgabe
    End Function

    ''' <summary>
    ''' Führt eine Abfrage durch und gibt das erste Ergebnis als <see cref="clRowData"/>-Objekt zurück.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement.</param>
    ''' <param name="arrParameters">Optional können die Formatwerten angegeben werden, die im SQL-String verwendet werden.</param>
    Public Function GetRowDataFromQuery(oQuery As Object, Optional arrParameters() As DbParameter = Nothing) As clRowData

        Dim strSQL As String
        ' clSQLQuery supplies its text via SQL, clSQLQueryNew via GetSQL, and anything else is
        ' converted with CStr.
        If TypeOf oQuery Is clSQLQuery Then
            strSQL = CType(oQuery, clSQLQuery).SQL
        ElseIf TypeOf oQuery Is clSQLQueryNew Then
            strSQL = CType(oQuery, clSQLQueryNew).GetSQL
        Else
            strSQL = CStr(oQuery)
        End If

        Dim oRowData As clRowData = Nothing
        Using drReader As DbDataReader = ExecLayer.ExecuteDataReader(strSQL, arrParameters, Nothing)
            ' Only the first row is read, and no rows gives Nothing.
            If drReader.Read Then
                oRowData = New clRowData(drReader)
            End If
            drReader.Close()
        End Using

        GetRowDataFromQuery = oRowData

    End Function


    ''' <summary>
    ''' Führt eine Abfrage durch.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement.</param>
    ''' <param name="bUseCache">Wenn diese als <code>True</code> übergeben wird, wird zuerst im Cache nachgesehen, ob der Wert der Abfrage bereits vorhanden ist, falls ja, wird dieser zurückgegeben.</param>
    ''' <param name="Parameters">Optional können die Formatwerten angegeben werden, die im SQL-String verwendet werden.</param>
    ''' <returns>Die Ergebniszelle der Abfrage.</returns>
    Public Function GetValueFromQuery(oQuery As Object, Optional bUseCache As Boolean = False, Optional Parameters As DbParameter() = Nothing, Optional bThrowOnError As Boolean = True) As Object

        Dim strSQL As String
        If TypeOf oQuery Is clSQLQuery Then
            strSQL = CType(oQuery, clSQLQuery).SQL
        ElseIf TypeOf oQuery Is clSQLQueryNew Then
            strSQL = CType(oQuery, clSQLQueryNew).GetSQL
        Else
            strSQL = CStr(oQuery)
        End If

        ' The cache is keyed on the SQL text alone, so it is skipped whenever parameters are
        ' passed. Otherwise calls with different parameter values would share one entry. A cached
        ' Nothing counts as a miss and the query runs. This method only reads the cache and stores
        ' nothing in it.
        If bUseCache AndAlso Parameters Is Nothing Then
            ' Im Cache nachsehen: 
            Dim oTmp = moCache.GetCacheEntry(strSQL)
            If oTmp IsNot Nothing Then
                Return oTmp
            End If
            'Wenn nicht vorhanden, dann normal auswerten
        End If

        GetValueFromQuery = ExecLayer.ExecuteScalar(strSQL, Parameters, , bThrowOnError)

    End Function
    ''' <summary>
    ''' Führt eine Abfrage durch.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement.</param>
    ''' <param name="bUseCache">Wenn diese als <code>True</code> übergeben wird, wird zuerst im Cache nachgesehen, ob der Wert der Abfrage bereits vorhanden ist, falls ja, wird dieser zurückgegeben.</param>
    ''' <param name="Parameters">Optional können die Formatwerten angegeben werden, die im SQL-String verwendet werden.</param>
    ''' <returns>Die Ergebniszelle der Abfrage als String. <see cref="mdTypes.MakeText"/></returns>
    Public Function GetStrFromQuery(oQuery As Object, Optional ByVal bUseCache As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing) As String
        Return MakeText(GetValueFromQuery(oQuery, bUseCache, arrParams))
    End Function
    ''' <summary>
    ''' Führt eine Abfrage durch.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement.</param>
    ''' <param name="bUseCache">Wenn diese als <code>True</code> übergeben wird, wird zuerst im Cache nachgesehen, ob der Wert der Abfrage bereits vorhanden ist, falls ja, wird dieser zurückgegeben.</param>
    ''' <param name="Parameters">Optional können die Formatwerten angegeben werden, die im SQL-String verwendet werden.</param>
    ''' <returns>Die Ergebniszelle der Abfrage als <see cref="Integer"/>. <see cref="mdTypes.MakeInt"/></returns>
    Public Function GetIntFromQuery(oQuery As Object, Optional ByVal bUseCache As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing) As Integer
        Return MakeInt(GetValueFromQuery(oQuery, bUseCache, arrParams))
    End Function
    ''' <summary>
    ''' Führt eine Abfrage durch.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement.</param>
    ''' <param name="bUseCache">Wenn diese als <code>True</code> übergeben wird, wird zuerst im Cache nachgesehen, ob der Wert der Abfrage bereits vorhanden ist, falls ja, wird dieser zurückgegeben.</param>
    ''' <param name="Parameters">Optional können die Formatwerten angegeben werden, die im SQL-String verwendet werden.</param>
    ''' <returns>Die Ergebniszelle der Abfrage als <see cref="Double"/>. <see cref="mdTypes.MakeDouble(Object, System.Nullable(Of Double))"/></returns>
    Public Function GetDblFromQuery(oQuery As Object, Optional ByVal bUseCache As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing) As Double
        Return MakeDouble(GetValueFromQuery(oQuery, bUseCache, arrParams))
    End Function
    ''' <summary>
    ''' Führt eine Abfrage durch.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement.</param>
    ''' <param name="bUseCache">Wenn diese als <code>True</code> übergeben wird, wird zuerst im Cache nachgesehen, ob der Wert der Abfrage bereits vorhanden ist, falls ja, wird dieser zurückgegeben.</param>
    ''' <param name="Parameters">Optional können die Formatwerten angegeben werden, die im SQL-String verwendet werden.</param>
    ''' <returns>Die Ergebniszelle der Abfrage als <see cref="Decimal"/>. <see cref="mdTypes.MakeDecimal(Object, System.Nullable(Of Decimal))"/></returns>
    Public Function GetDecFromQuery(oQuery As Object, Optional ByVal bUseCache As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing) As Decimal
        Return MakeDecimal(GetValueFromQuery(oQuery, bUseCache, arrParams))
    End Function

    Public Function GetBoolFromQuery(oQuery As Object, Optional ByVal bUseCache As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing) As Boolean
        Return mdTypes.MakeBool(GetValueFromQuery(oQuery, bUseCache, arrParams))
    End Function
    ''' <summary>
    ''' Führt eine Abfrage durch und gibt das Ergebnis als DateTime zurück. Dazu wird immer die deutsche Kultur angenommen.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement</param>
    ''' <param name="bUseCache">Wenn <c>True</c>, dann wird zuerst aus dem Puffer gelesen, ob der Inhalt zuvor abgelegt wurde.</param>
    ''' <param name="arrParams">Optional die Format-Strings, die in den Query-String eingearbeitet werden sollen.</param>
    ''' <returns>Den Inhalt der Zelle als <see cref="Date"/></returns>
    Public Function GetDateFromQuery(oQuery As Object, Optional bUseCache As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing) As Date
        Return MakeDate(GetValueFromQuery(oQuery, bUseCache, arrParams))
    End Function

    ''' <summary>
    ''' Führt eine Abfrage durch. Und gibt die Daten als Array zurück.
    ''' </summary>
    ''' <param name="oQuery">Ein <see cref="clSQLQuery"/> oder <see cref="clSQLQueryNew"/>-Objekt oder ein String mit dem SQL-Statement</param>
    ''' <param name="bCacheIt">Wenn <c>True</c>, dann kann, und zwar bei darauf aufbauenden Funktionen, z.B. <see cref="CodeTable"/>-Abfragen, der Inhalt im Puffer wiedergefunden werden.</param>
    ''' <param name="bCacheHit">Wenn im Puffer etwas gefunden wurde, dann wird diese Variable auf True gesetzt.</param>
    ''' <param name="arrParams">Optional die Format-Strings, die in den Query-String eingearbeitet werden sollen.</param>
    ''' <param name="bThrowExceptions">Sollte bei der Abfrage ein Fehler auftreten, wird eine Exception ausgeworfen, wenn diese Werte auf True steht.</param>
    ''' <param name="nCommandTimeout">Gibt die maximale Dauer der Ausführung der Abfrage an, -1, wenn nicht überschrieben werden soll.</param>
    ''' <returns>Die Zellenwerte als Array. Es wird <c>null</c> zurückgegeben, wenn nichts zurückgegeben wurde.</returns>
    Public Function GetListFromQuery(oQuery As Object, Optional bCacheIt As Boolean = False, Optional ByRef bCacheHit As Boolean = False, Optional arrParams() As DBA.DbParameter = Nothing, Optional bThrowExceptions As Boolean = True, Optional nCommandTimeout As Integer = -1) As Object(,)

        Dim oValues(,) As Object = Nothing

        Dim strSQL As String
        If TypeOf oQuery Is clSQLQuery Then
            strSQL = CType(oQuery, clSQLQuery).SQL
        ElseIf TypeOf oQuery Is clSQLQueryNew Then
            strSQL = CType(oQuery, clSQLQueryNew).GetSQL
        Else
            strSQL = CStr(oQuery)
        End If

        ' The cache is only read here and is keyed on the SQL text; arrParams are not part of the
        ' key. bCacheHit is set to True on a hit but is never reset, so callers must initialise it
        ' to False.
        If bCacheIt Then
            oValues = moCache.GetCacheEntry(strSQL)
            If oValues IsNot Nothing Then
                bCacheHit = True
                Return oValues
            End If
        End If

        If oValues Is Nothing Then
            Using drReader As DbDataReader = ExecLayer.ExecuteDataReader(strSQL, arrParams,, bThrowExceptions,, nCommandTimeout)
                If drReader IsNot Nothing Then
                    ' Anzahl der Einträge pro Zeile ermitteln: 
                    Dim nFieldCount As Integer = drReader.FieldCount - 1
                    ' myValues is a single buffer that GetValues refills for every row, so each
                    ' row is stored as a clone. Adding the buffer itself would leave every row
                    ' showing the last row's values.
                    Dim myValues(0 To nFieldCount) As Object

                    Dim iEntryCount As Integer
                    Dim resultRows As List(Of Object())
                    Try
                        'Hier sammeln wir erst einmal alle Zeilen
                        resultRows = New List(Of Object())

                        ' --------------------------------------------------------------------------------------------------- 
                        If Not drReader.HasRows Then
                            If bThrowExceptions Then drReader.Read()
                            ' No rows yields Nothing, not a zero-length array, so callers must
                            ' test for Nothing before reading the bounds.
                            GetListFromQuery = Nothing
                            Exit Function
                        End If

                        ' --------------------------------------------------------------------------------------------------- 
                        While drReader.Read

                            'Daten lesen:
                            drReader.GetValues(myValues)
                            'Daten erweitern:
                            resultRows.Add(myValues.Clone)

                            ' --------------------------------------------------------------------------------------------------- 
                        End While
                    Finally
                        drReader.Close()
                    End Try
                    ' Daten übertragen 
                    'Array für alle Daten aufbauen
                    oValues = New Object(0 To resultRows.Count - 1, 0 To nFieldCount) {}

                    ' The result is rows by columns, zero-based. For example, 3 rows of 4 columns
                    ' give oValues(0 To 2, 0 To 3). nFieldCount holds the upper column index,
                    ' FieldCount - 1, not the count.
                    Dim iRowCount As Integer = 0
                    For Each line In resultRows

                        iEntryCount = 0
                        For Each Eintrag In line
                            ' DBNull becomes Nothing, so callers only need to test for one kind of
                            ' empty value.
                            If IsDBNull(Eintrag) Then Eintrag = Nothing
                            oValues(iRowCount, iEntryCount) = Eintrag
                            iEntryCount += 1
                        Next
                        iRowCount += 1
                    Next

                End If

            End Using
        End If

        Return oValues
    End Function

    ''' <summary>
    ''' Erstellt eine Datatable und liest alle Zeilen und Spalten aus -> <see cref="clExecLayer.ExecuteDataTable(String, DbParameter(), ByRef DbCommand, Boolean, Integer, Boolean)" /> 
    ''' Gibt dann je eine Zeile als <see cref="clSCollection"></see> zurück. Es sollte also ein Filter auf max. 1 Zeile erfolgen, weil beim jeweils ersten Aufruf der ID-Wert gelesen wird.
    ''' </summary>
    ''' <param name="oQuery">Die Abfrage als String. Wenn ein Feldname abgerufen wird, der nicht vorhanden ist, dann wird eine Exception geworfen.</param>
    ''' <returns>Eine <see cref="clSCollection"></see> mit den Namen als ID-Wert und dem Wert des Feldes</returns>
    Public Function GetFieldIDValuePairsFromQuery(oQuery As Object) As clSCollection
        Dim dt = GetDataTableFromQuery(oQuery)
        Dim colRet = New clSCollection

        ' Only the first row is used and further rows are ignored. No rows gives an empty
        ' collection.
        If (dt.IsInitialized AndAlso dt.Rows.Count > 0) Then
            For Each col As DataColumn In dt.Columns
                ' Eintragen in Result-Collection, key ist der ID-Wert
                Dim val = dt.Rows(0).Item(col.ColumnName)
                If IsDBNull(val) Then val = Nothing
                ' Keys are field IDs looked up in the field map by column name, and DBNull values
                ' become Nothing.
                colRet.Item(FieldMap.FieldIDbyRealName(col.ColumnName)) = val
            Next
        End If

        Return colRet
    End Function

#End Region

#Region "Check Tables"
    ''' <summary>
    ''' Prüft, ob ein entsprechendes Feld in der Datenbank vorhanden ist.
    ''' </summary>
    ''' <param name="strTableName">Name der Datenbanktabelle.</param>
    ''' <param name="strFieldName">Name des Feldes.</param>
    ''' <param name="oCache">Optionaler Cache, wird bei wiederholten Aufrufen, z.B. bei der Fieldmap-Synchronisierung, wiederverwendet</param>
    ''' <returns><code>True</code>, wenn Feld vorhanden ist.</returns>
    Public Function CheckFieldExist(strTableName As String, strFieldName As String, Optional ByVal oCache As clCheckFieldExistsCache = Nothing) As Boolean
        ' WHERE 1 = 0 returns no rows, only the column schema, so only the column list is read.
        Dim strSQL = "SELECT * FROM dbo." & strTableName & " WHERE 1 = 0;"
        Try
            If oCache Is Nothing Then
                oCache = New clCheckFieldExistsCache()
            End If

            ' Locking the cache stops concurrent callers that share one cache from clearing and
            ' refilling its column list while another caller reads it.
            SyncLock oCache
                'Check if table has already been queried
                If oCache Is Nothing OrElse oCache.mstrLastTableStatement <> strSQL Then
                    mdTracer.Trace("CheckFieldExist", strSQL, "")
                    Dim dTable = ExecLayer.ExecuteDataTable(strSQL)
                    If oCache IsNot Nothing Then oCache.mstrColumnsResult.Clear()
                    For Each dCol As DataColumn In dTable.Columns
                        ' Names are stored lower-cased and the field name is lower-cased before
                        ' lookup, so the check ignores case.
                        oCache.mstrColumnsResult.Add(dCol.ColumnName.ToLower)
                    Next
                    oCache.mstrLastTableStatement = strSQL
                End If
                If oCache.mstrColumnsResult.Contains(strFieldName.ToLower) Then
                    Return True
                End If
            End SyncLock
        Catch ex As Exception
            ' Any failure, including a missing table, is reported as False instead of being
            ' thrown.
            SilentlyIgnoreException(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True only if the strings differ in case alone. "Name" and "NAME" give True, while
    ''' "Name" and "Name", or "Name" and "Nam", give False.
    ''' </summary>
    Private Shared Function IsEqualButDifferentCase(str1 As String, str2 As String) As Boolean
        Return str1.Equals(str2, StringComparison.InvariantCultureIgnoreCase) AndAlso Not str1.Equals(str2, StringComparison.InvariantCulture)
    End Function

    ''' <summary>
    ''' Aligns one field entry with its node in the XML field map, matched first by table ID and
    ''' then by field ID. Each difference is applied as its own ChangeFieldmapField call on the
    ''' transaction.
    ''' </summary>
    Public Sub CheckFieldNameCaseAndGroupAndParams(oAlterTableTransaction As clAlterTablesTransaction, oField As mdFieldmap.FieldMap.Entry, oXmlFieldMap As System.Xml.XmlDocument)
        For Each oTableNode As Xml.XmlNode In oXmlFieldMap.GetElementsByTagName("Table")
            If oTableNode.Attributes("ID").Value = oField.Table.TableID Then
                For Each oFieldNode As Xml.XmlNode In oTableNode.ChildNodes
                    If oFieldNode.Attributes IsNot Nothing AndAlso oFieldNode.Attributes("ID") IsNot Nothing AndAlso oFieldNode.Attributes("ID").Value = oField.FieldID Then
                        Dim strRealname As String = oFieldNode.Attributes("RealName").Value
                        Dim strGroup As String = If(oFieldNode.Attributes("Group") IsNot Nothing, oFieldNode.Attributes("Group").Value, "")
                        Dim strParams As String = If(oFieldNode.Attributes("Parameters") IsNot Nothing, oFieldNode.Attributes("Parameters").Value, "")

                        ' The XML real name is only adopted when it differs in case alone; a
                        ' different spelling is not applied here.
                        If IsEqualButDifferentCase(oField.RealFieldName, strRealname) Then
                            oAlterTableTransaction.ChangeFieldmapField(oField.FieldID, "", strRealname, "", "", -1, "", "", "", Nothing, True, Nothing, Nothing)
                        End If

                        ' Group is compared case-sensitively, and a missing Group attribute counts
                        ' as empty, so a group set only in the database is cleared.
                        If Not oField.Group.Equals(strGroup, StringComparison.InvariantCulture) Then
                            oAlterTableTransaction.ChangeFieldmapField(oField.FieldID, "", "", "", "", -1, "", strGroup, "", Nothing, True, Nothing, Nothing)
                        End If

                        If IsNotEmpty(strParams) Then ' Fieldmap.xml has a parameter (possibly changed by developer) that we have to overwrite in the DB. 
                            ' Parameters are only overwritten when the database has none or when
                            ' they differ only in case; other differing values are kept.
                            If String.IsNullOrEmpty(oField.Parameters) OrElse IsEqualButDifferentCase(oField.Parameters, strParams) Then
                                oAlterTableTransaction.ChangeFieldmapField(oField.FieldID, "", "", "", "", -1, "", "", strParams, Nothing, True, Nothing, Nothing)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The XML decides the flag in both directions. A deprecated table or field sets it, and
    ''' otherwise an entry currently flagged as deprecated is cleared.
    ''' </summary>
    Public Sub CheckFieldIsDeprecated(oAlterTableTransaction As clAlterTablesTransaction, oField As mdFieldmap.FieldMap.Entry, oXmlFieldMap As System.Xml.XmlDocument)
        For Each oTableNode As Xml.XmlNode In oXmlFieldMap.GetElementsByTagName("Table")
            If oTableNode.Attributes("ID").Value = oField.Table.TableID Then
                For Each oFieldNode As Xml.XmlNode In oTableNode.ChildNodes
                    If oFieldNode.Attributes IsNot Nothing AndAlso oFieldNode.Attributes("ID") IsNot Nothing AndAlso oFieldNode.Attributes("ID").Value = oField.FieldID Then
                        If (oTableNode.Attributes("Deprecated") IsNot Nothing AndAlso mdTypes.MakeBool(oTableNode.Attributes("Deprecated").Value)) OrElse (oFieldNode.Attributes("Deprecated") IsNot Nothing AndAlso mdTypes.MakeBool(oFieldNode.Attributes("Deprecated").Value)) Then
                            oAlterTableTransaction.ChangeFieldmapField(oField.FieldID, "", "", "", "", -1, "", "", "", Nothing, True, Nothing, True)
                        Else
                            If oField.Deprecated Then
                                oAlterTableTransaction.ChangeFieldmapField(oField.FieldID, "", "", "", "", -1, "", "", "", Nothing, True, Nothing, False)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calculated fields have no column and are skipped. An existing column gets a type check. When
    ''' field IDs are used and an XML map is given, its name case, group, parameters and deprecation
    ''' flag are also synchronised.
    ''' </summary>
    Protected Sub _AddOrChangeField(oAlterTableTransaction As clAlterTablesTransaction, oField As mdFieldmap.FieldMap.Entry, bUsesFieldIDs As Boolean, Optional oXmlFieldMap As System.Xml.XmlDocument = Nothing, Optional oCheckFieldExistsCache As clCheckFieldExistsCache = Nothing)
        ' Feld anlegen falls es noch nicht existiert
        If Not oField.IsCalculatedField Then
            If CheckFieldExist(oField.Table.SQLTableName, oField.RealFieldName, oCheckFieldExistsCache) Then
                ' Prüfen ob Feldformat stimmt:
                If CheckFieldType(oField.Table.SQLTableName, oField.RealFieldName, oField.FieldType, oField.Size) = enCheckFieldTypeStatus.enFieldTypeNOK Then
                    ' NOK
                    ' Feldtyp ändern
                    mdTracer.Trace("WrongFieldType", oField.Table.SQLTableName & "." & oField.RealFieldName, "")
                    ' A type mismatch on a table's key field is left unchanged, except in
                    ' Config_FL_Fieldmap, where every field's type is changed.
                    If LCase(oField.Table.SQLTableName) = LCase("Config_FL_Fieldmap") Then
                        _ChangeFieldType(oAlterTableTransaction, oField.Table.SQLTableName, oField.RealFieldName, oField.FieldID, oField.FieldType, bUsesFieldIDs, Right(oField.FieldID, 3) = "999", oField.Size)
                    ElseIf oField.FieldID <> oField.Table.KeyField.FieldID Then
                        _ChangeFieldType(oAlterTableTransaction, oField.Table.SQLTableName, oField.RealFieldName, oField.FieldID, oField.FieldType, bUsesFieldIDs, Right(oField.FieldID, 3) = "999", oField.Size)
                    End If
                End If
                If bUsesFieldIDs AndAlso oXmlFieldMap IsNot Nothing Then
                    CheckFieldNameCaseAndGroupAndParams(oAlterTableTransaction, oField, oXmlFieldMap)
                    CheckFieldIsDeprecated(oAlterTableTransaction, oField, oXmlFieldMap)
                End If
            Else
                ' Feld nicht vorhanden. Anlegen
                Dim strSQLColumnType = GetSQLFieldType(oField.FieldType, oField.FieldID.EndsWith("999"))
                Dim strSQL = String.Format(mdGlobals.DBLayer.SQL_FIRST_FIELD, oField.Table.SQLTableName)
                ' A failing SQL_FIRST_FIELD statement is taken to mean the table does not exist
                ' yet. In that case only a field whose ID ends in "000" may create the table, as
                ' its primary key, and any other field throws. The key field must therefore be
                ' processed first.
                If ExecLayer.Execute(strSQL, False, -1, True).IsError Then
                    ' append field to DB
                    If oField.FieldID.EndsWith("000") Then
                        ' Primary Key erstellen
                        strSQL = "CREATE TABLE " & mdGlobals.DBLayer.SQLSchema & "." & oField.Table.SQLTableName & " (" & oField.RealFieldName & " " & strSQLColumnType & " PRIMARY KEY)"
                        mdTracer.Trace("CheckFieldExist", strSQL, "")
                        ExecLayer.Execute(strSQL, True, -1, True)
                    Else
                        Throw New mimevel.common.Exceptions.MimevelException("Fehler beim Anlegen der Tabelle " & oField.Table.SQLTableName & ": Beim Anlegen von Tabellen muss der Primärschlüssel als erstes Feld angegeben werden.")
                    End If
                Else
                    Dim strNotNull As String = ""
                    Dim strNotNullComma As String = ""
                    GetSQLFieldTypeExtension(oField.Table.SQLTableName, oField.RealFieldName, oField.FieldID, oField.FieldType, strNotNull, strNotNullComma)

                    strSQL = "ALTER TABLE " & oField.Table.SQLTableName & " ADD " & oField.RealFieldName & " " & strSQLColumnType & strNotNull & strNotNullComma
                    mdTracer.Trace("CheckFieldExist", strSQL, "")
                    ExecLayer.Execute(strSQL, True, -1, True)

                    ' When a field ending in "999" is added to a table whose key is not an auto
                    ' counter, the primary key is dropped and recreated over the key field and
                    ' this field.
                    If oField.FieldID.EndsWith("999") Then
                        ' Primary key anpassen
                        If oField.Table.KeyField.FieldType <> mdFieldmap.enFieldType.enAutoCounterInt Then
                            _DeletePrimaryKey(oAlterTableTransaction, oField.Table.SQLTableName)
                            _AddPrimaryKey(oAlterTableTransaction, oField.Table.SQLTableName, oField.Table.KeyField.RealFieldName, oField.RealFieldName)
                        End If
                    End If
                End If
                ' This recheck uses a fresh cache, because the shared cache still holds the column
                ' list read before the column was added and would report the column as missing.
                If CheckFieldExist(oField.Table.SQLTableName, oField.RealFieldName, Nothing) = False Then
                    Throw New mimevel.common.Exceptions.MimevelException("Anlegen des Feldes " & oField.RealFieldName & " in Tabelle " & oField.Table.SQLTableName & " fehlgeschlagen!")
                End If
            End If
        End If
    End Sub


#Region "Functions and Stored Procedures"
    ''' <summary>
    ''' Gibt nur die Existenz einer gespeicherten Funktion in SQL bzw. View zurück.
    ''' Für die Funktionen, die nachgeladen werden, siehe <see cref="ExecuteStoredSQL"/>.
    ''' </summary>
    ''' <param name="strName">Der Name der View bzw. Funktion, nicht das komplette Statement mit Parameterindikation.</param>
    ''' <returns>Kann in Zukunft auch die Versionsnummer testen, im Moment nur Existenz.</returns>
    Public Function CheckSQLObjectExists(strName As String) As Boolean
        Return DBLayer.CheckSQLObjectExists(strName, ExecLayer)
    End Function

    Public Function CheckSQLFunctionExists(strName As String) As Boolean
        Return DBLayer.CheckSQLFunctionExists(strName, ExecLayer)
    End Function

    ''' <summary>
    ''' Ermittelt den Code für eine Funktion.
    ''' </summary>
    ''' <param name="strName">Der Name der View bzw. Funktion, nicht das komplette Statement mit Parameterindikation.</param>
    ''' <returns>Der Code-Wert der View.</returns>
    Public Function GetSQLObjectCode(strName As String) As String
        If DBLayer.SQLServer Then
            ' Single quotes are doubled so that the name stays inside the string literal.
            Return MakeText(ExecLayer.ExecuteScalar("SELECT OBJECT_DEFINITION(OBJECT_ID ('" & Replace(strName, "'", "''") & "'))"))
        Else
            Return MakeText(ExecLayer.ExecuteScalar("select routine_definition from information_schema.routines where routine_name='" & Replace(strName, "'", "''") & "'"))
        End If
    End Function

    ''' <summary>
    ''' Prüft, ob es sich um eine Version neuer als die derzeit vorhandene Version handelt.
    ''' Es wird in der aktuellen Datei nach Version bzw. Erstellungsdatum gesucht, je nachdem,
    ''' was zuerst vorkommt funktioniert auch mit Views.
    ''' </summary>
    ''' <param name="strSQL">Der liegende SQL-Code der Old-Version.</param>
    ''' <returns>Die aktuellste Versionsnummer als String.</returns>
    Public Shared Function GetVersionNumber(strSQL As String) As String
        ' The script is lower-cased so the markers match in any case. The first "version:"
        ' followed by whitespace and eight digits wins. "create date:" is only tried when no
        ' version is found, and no marker at all yields an empty string.
        Dim strVersion As String = Regex.Match(strSQL.ToLower, "version:\s+(\d{8})").Groups(1).Value
        If String.IsNullOrEmpty(strVersion) Then
            strVersion = Regex.Match(strSQL.ToLower, "create date:\s+(\d{8})").Groups(1).Value
        End If
        Return strVersion
    End Function

    Public Function CheckAssemblyExists(strName As String) As Boolean
        ' Only user-defined assemblies count, and the assembly exists when the query yields a
        ' value.
        Return ExecLayer.ExecuteScalar("SELECT principal_id FROM sys.assemblies asms WHERE asms.name = N'" & Replace(strName, "'", "''") & "' and is_user_defined=1") IsNot Nothing
    End Function


    ''' <summary>
    ''' Checks if a function is available with correct version if not, the function will be dropped and recreated.
    ''' </summary>
    ''' <param name="strName">The name of the stored procedure</param>
    ''' <param name="bOverWriteEmptyVersion">If <c>True</c> the function will be overwritten, if no version currently available. This will be always the case in Sybase! (Default: False)</param>
    Public Sub ExecuteStoredSQL(strName As String, Optional bOverWriteEmptyVersion As Boolean = False)
        ' The script is taken from the SQLFunctions resources under the object's name.
        Dim strSQL = SQLFunctions.ResourceManager.GetObject(strName).ToString()
        'Check version
        Dim strNewVersion = GetVersionNumber(strSQL)
        If CheckSQLFunctionExists(strName) Then
            Dim strOldVersion = GetVersionNumber(GetSQLObjectCode(strName))
            ' Versions are eight-digit strings, so the text comparison orders them like numbers:
            ' "12345679" is newer than "12345678". An equal version is left alone. An existing
            ' object without a version is kept unless bOverWriteEmptyVersion is set and the script
            ' carries a version. A script without a version never replaces an existing object,
            ' because an empty string compares lowest.
            If (String.IsNullOrEmpty(strOldVersion) AndAlso Not bOverWriteEmptyVersion) OrElse (strNewVersion <= strOldVersion) Then Exit Sub
            'Drop if version is changed
            If strSQL.ContainsCI("CREATE VIEW") Then
                ' Whether a view or a function is dropped depends only on whether the script
                ' contains CREATE VIEW.
                ExecLayer.Execute("DROP VIEW " & strName, False, -1, True)
            Else
                ExecLayer.Execute("DROP FUNCTION " & strName, False, -1, True)
            End If
        End If

        'Create or update function
        For Each strSQLStatement As String In strSQL.Split(New String() {vbCrLf & "GO" & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            ' GO is a batch separator of client tools, not T-SQL. The script is therefore split
            ' into batches on lines holding only GO, and each batch runs on its own. A GO not
            ' framed by CRLF on both sides stays in the text.
            If ExecLayer.Execute(strSQLStatement, False, -1, True).IsOk Then
            End If
        Next
    End Sub

#End Region

#End Region

End Class
