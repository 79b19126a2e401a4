' Extends table-map entries with SQL select building from row identifiers, a per-entry cache of
' derived field lists, join lookup between tables, owner defaulting by owner type, per-owner table
' statistics and XML export of table attributes. Join lookups read this entry's JoinMap, the
' global FieldMap and its triple-join table, and the global TableMap; GetPossibleJoin tries them
' in a fixed order and falls back to the target's reversed join. Entries compare, hash and sort by
' TableID. EntryWithAlias switches identity to its alias, so one table can appear several times
' under different aliases. JoinMapEntry holds the source side (Table1, Field1, Owner1) and the
' target side (Table2, Field2, Owner2) of a join.
Imports eAgentur.Fido.DocMerge
Imports System.Text.RegularExpressions
Imports eAgentur.Fido.Indices
Imports eAgentur.Fido.UserSelect
Imports System.Xml.XPath
Imports mimevel.common.Exceptions
Imports ICSharpCode.SharpZipLib
Imports eAgentur.Fido.DynFilter
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap

#Region "Classes"
  Partial Public Class TableMap
    Inherits Dictionary(Of String, Entry)

    Partial Public Class Entry
      Implements IComparable

      Public Sub SetIsHiddenInReportDesigner(bIsHiddenInReportDesigner As Boolean)
        mbIsHiddenInReportDesigner = bIsHiddenInReportDesigner
      End Sub

      ''' <summary>
      ''' Delegates to the key/key2/owner overload. Key2 is passed only when the identifier's table
      ''' has a key2 column. A Nothing identifier passes Nothing for all three parts.
      ''' </summary>
      Readonly Property SQLFullSelect(DataBlock As clDataBlock, oIdentifier As clRowIdentifier, Optional bWithCalculatedFields As Boolean = False, Optional arrAdditionalFields As IEnumerable(Of FieldMap.Entry) = Nothing) As String
        Get
          If oIdentifier Is Nothing Then
            Return Me.SQLFullSelect(DataBlock, Nothing, Nothing, Nothing, bWithCalculatedFields, arrAdditionalFields)
          End If
          Return Me.SQLFullSelect(DataBlock, oIdentifier.Key, If(oIdentifier.Table.ContainsKey2Column, oIdentifier.Key2, Nothing), oIdentifier.Owner, bWithCalculatedFields, arrAdditionalFields)
        End Get
      End Property

      ''' <summary>
      ''' With two or more identifiers, builds the base select and ORs one parenthesised condition
      ''' per identifier. Example with two identifiers without key2: "... WHERE (key AND owner) OR
      ''' (key AND owner)".
      ''' </summary>
      Readonly Property SQLFullSelect(DataBlock As clDataBlock, arrIdentifiers() As clRowIdentifier, Optional bWithCalculatedFields As Boolean = False, Optional arrAdditionalFields As IEnumerable(Of FieldMap.Entry) = Nothing) As String
        Get
          If arrIdentifiers Is Nothing Then
            Return Me.SQLFullSelect(DataBlock, Nothing, Nothing, Nothing, bWithCalculatedFields, arrAdditionalFields)
          ElseIf arrIdentifiers.Length = 1 Then
            Return Me.SQLFullSelect(DataBlock, arrIdentifiers(0), bWithCalculatedFields, arrAdditionalFields)
          Else
            Return Me(DataBlock, bWithCalculatedFields, arrAdditionalFields) & " WHERE (" & String.Join(") OR (", arrIdentifiers.Select(
              Function(RI)
                ' Each identifier checks its own table for a key2 column, so a mixed array can
                ' yield groups with and without a Key2Field condition.
                Return clDataEngine.GetSQLPart(KeyField, RI.Key) + If(RI.Table.ContainsKey2Column, " AND " + clDataEngine.GetSQLPart(Key2Field, RI.Key2), "") + " AND " + clDataEngine.GetSQLPart(OwnerField, RI.Owner)
              End Function)) + ")"
          End If
        End Get
      End Property

      ''' <summary>
      ''' Computes a value lazily under a name and keeps it until the cache is cleared. The whole
      ''' cache is dropped when Fields.Count differs from the count recorded at the last insert, so
      ''' adding or removing fields refreshes every derived list. Replacing a field while keeping
      ''' the count does not refresh it. The lock also serialises initValues, so concurrent callers
      ''' compute each name only once.
      ''' </summary>
      Private Function GetCachedValue(Of T)(strName As String, initValues As Func(Of T)) As T
        Dim oVal As Object = Nothing
        SyncLock mCachedValues
          ' 2024-02-29 Issue 8896 Potenzieller letztmaliger Test
          If mlLastFieldCount <> Fields.Count Then
            ' Clearing here reenters the lock on mCachedValues from the same thread; Monitor locks
            ' are reentrant, so this does not block.
            ClearCachedValues()
          End If
          If Not mCachedValues.TryGetValue(strName, oVal) Then
            oVal = initValues.Invoke()
            mCachedValues.Add(strName, oVal)
            ' The count is recorded only when a value is added, so a cache hit never refreshes it.
            mlLastFieldCount = Fields.Count
          End If
        End SyncLock
        Return oVal
      End Function

      Private Sub ClearCachedValues()
        SyncLock mCachedValues
          mCachedValues.Clear()
        End SyncLock
      End Sub

      ''' <summary>
      ''' Returns the cached list object itself, so every caller receives the same instance until
      ''' the cache is invalidated.
      ''' </summary>
      Public Function NormalFields() As List(Of FieldMap.Entry)
        Return GetCachedValue("NormalFields", Function() Fields.FindAll(Function(f) Not f.IsCalculatedField))
      End Function

      Public Function InformationalFields() As List(Of FieldMap.Entry)
        Return GetCachedValue("InformationalFields", Function() Fields.FindAll(Function(f) f.IsInformationalField))
      End Function

      ''' <summary>
      ''' Returns the first JoinMap entry toward oTable whose UseForUI flag matches, so JoinMap
      ''' order decides between several candidates.
      ''' </summary>
      Public Function GetRelevantJoin(oTable As Entry, UseForUI As Boolean) As JoinMapEntry
        For Each jme As JoinMapEntry In JoinMap
          If jme.Table2 = oTable.TableID AndAlso jme.UseForUI = UseForUI Then
            Return jme
          End If
        Next
        Return Nothing
      End Function

      ''' <summary>
      ''' Sucht in Richtung oTable nach einem Join-Eintrag.
      ''' Wenn colSkipFields angegeben ist (z.B. bei Mehrfachjoins), werden Felder, die sich in der Liste
      ''' befinden, nicht berücksichtigt
      ''' </summary>
      ''' <param name="oTable"></param>
      ''' <returns></returns>
      Public Function GetRelevantJoin(oTable As Entry, Optional colSkipFields As List(Of String) = Nothing) As JoinMapEntry
        ' Skipping by Field1 lets a caller walk several joins to the same table one by one, adding
        ' each used Field1 to colSkipFields.
        For Each jme As JoinMapEntry In JoinMap
          If jme.Table2 = oTable.TableID Then
            If colSkipFields Is Nothing OrElse Not colSkipFields.Contains(jme.Field1) Then
              Return jme
            End If
          End If
        Next
        Return Nothing
      End Function

      Public Function GetRelevantJoin(oField As FieldMap.Entry) As JoinMapEntry
        For Each jme As JoinMapEntry In JoinMap
          ' Matches the field on either side of the join, so a field used as source or as target
          ' finds the same entry.
          If oField.FieldID.IsAnyOf(jme.Field1, jme.Field2) Then
            Return jme
          End If
        Next
        Return Nothing
      End Function

      ''' <summary>
      ''' Tries, in order: a declared join toward oTable, a join built from derived field IDs, a
      ''' triple-join row for this table, and finally oTable's own join toward this table, reversed.
      ''' </summary>
      Public Function GetPossibleJoin(oTable As Entry) As JoinMapEntry
        Dim op As JoinMapEntry = GetRelevantJoin(oTable)

        If op IsNot Nothing Then Return op

        ' Field IDs are this TableID, a digit and the target TableID. Example: this "A1", target
        ' "B2" gives "A16B2" and "A17B2".
        Dim strFieldID1 As String = Me.TableID + "6" + oTable.TableID
        Dim strFieldID2 As String = Me.TableID + "7" + oTable.TableID

        ' When both tables share an owner type, or this owner type is unknown, the owner side uses
        ' this table's own owner field instead of the second derived field.
        If (Me.OwnerType = oTable.OwnerType OrElse Me.OwnerType = enOwnerType.enUnknown) Then strFieldID2 = Me.OwnerField.FieldID

        If mdGlobals.FieldMap.ContainsKey(strFieldID1) AndAlso mdGlobals.FieldMap.ContainsKey(strFieldID2) Then
          ' Field1 is joined to the target key and Owner1 to the target owner field; Table2Field
          ' stays Nothing.
          Return New JoinMapEntry(Me.TableID, oTable.TableID, strFieldID1, oTable.KeyField.FieldID, strFieldID2, oTable.OwnerField.FieldID, Nothing, False, False, False, False, False, False)
        End If

        ' Rows are matched only on element 0 against this TableID. Element 1 becomes Table2Field,
        ' element 2 the join field and element 3 the owner field.
        For Each oTripJoin As String() In mdGlobals.FieldMap.Tripplejoins
          If Me.TableID = oTripJoin(0) Then
            Return New JoinMapEntry(Me.TableID, oTable.TableID, oTripJoin(2), oTable.KeyField.FieldID, oTripJoin(3), oTable.OwnerField.FieldID, oTripJoin(1), False, False, False, False, False, False)
          End If
        Next
        If op Is Nothing Then
          ' The reversal applies only when oTable declares a join back to this table; otherwise
          ' the result is Nothing.
          op = oTable.GetRelevantJoin(Me)?.Reverse
        End If
        Return op

      End Function

      ''' <summary>
      ''' Depth-first search through JoinMap order, following only entries without Table2Field. It
      ''' returns the first chain found, which is not necessarily the shortest. With the default
      ''' depth 3, chains have at most three entries; depth 0 returns Nothing.
      ''' </summary>
      Public Function EstimateJoinChain(oTable As Entry, Optional nMaxDepth As Integer = 3) As IEnumerable(Of JoinMapEntry)
        If nMaxDepth = 0 Then Return Nothing

        For Each je As JoinMapEntry In JoinMap
          If je.Table2Field.IsNotEmpty() Then
            Continue For
          End If
          If je.Table2 = oTable.TableID Then
            Return {je}
          End If
          Dim oTempJoin = mdGlobals.TableMap(je.Table2).EstimateJoinChain(oTable, nMaxDepth - 1)
          If oTempJoin IsNot Nothing Then
            Return mdTools.Append(Of JoinMapEntry)({je}, oTempJoin)
          End If
        Next

        Return Nothing
      End Function
      ''' <summary>
      ''' Breadth-first search over the JoinMaps of every table in the global TableMap, using each
      ''' join in both directions. It returns all chains of the minimal length found, each no longer
      ''' than nMaxDepth. Entries with Table2Field set are ignored. Tables can be revisited, bounded
      ''' only by nMaxDepth.
      ''' </summary>
      Public Function EstimateJoinChains(oTargetTable As Entry, Optional nMaxDepth As Integer = 3) As IEnumerable(Of List(Of JoinMapEntry))
        Dim entryTableId As String = TableID
        Dim targetTableId As String = oTargetTable.TableID
        Dim tableQueue As New Queue(Of (joinedTable As String, joinMapEntries As List(Of JoinMapEntry)))
        Dim resultList As New List(Of List(Of JoinMapEntry))
        Dim minLength As Integer = Integer.MaxValue

        tableQueue.Enqueue((entryTableId, New List(Of JoinMapEntry)))
        While tableQueue.Count > 0
          Dim joinEntry = tableQueue.Dequeue()
          ' A partial chain that already has nMaxDepth entries is not extended. With depth 3, a
          ' two-entry chain can still grow to three and reach the target.
          If joinEntry.joinMapEntries.Count >= nMaxDepth Then
            Continue While
          End If
          ' Partials of exactly minLength are still expanded, and their longer results are
          ' rejected below.
          If (joinEntry.joinMapEntries.Count > minLength) Then
            Continue While
          End If
          For Each t As KeyValuePair(Of String, Entry) In mdGlobals.TableMap
            For Each je As JoinMapEntry In t.Value.JoinMap
              If je.Table2Field.IsNotEmpty() Then
                Continue For
              End If
              Dim otherTable As String = Nothing
              ' A join is followed from either side, and the entry is stored unreversed. A chain
              ' can therefore contain entries whose Table1 is the table reached later.
              If je.Table1 = joinEntry.joinedTable Then
                otherTable = je.Table2
              ElseIf je.Table2 = joinEntry.joinedTable Then
                otherTable = je.Table1
              Else
                Continue For
              End If
              ' Each branch gets its own copy, so queued paths never share and mutate one list.
              Dim newMapEntries As New List(Of JoinMapEntry)(joinEntry.joinMapEntries) From {je}
              If otherTable = targetTableId Then
                If newMapEntries.Count > minLength Then
                  Continue For
                End If
                ' A shorter hit discards earlier results; a hit of equal length is added beside
                ' them.
                If newMapEntries.Count < minLength Then
                  resultList.Clear()
                  minLength = newMapEntries.Count
                End If
                resultList.Add(newMapEntries)
              Else
                tableQueue.Enqueue((otherTable, newMapEntries))
              End If
            Next
          Next
        End While
        Return resultList
      End Function

      Public Overridable Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by TableID. A Nothing argument gives 1, since String.CompareTo(Nothing) returns
        ' 1.
        Return Me.TableID.CompareTo((CType(obj, Entry))?.TableID)
      End Function

      ''' <summary>
      ''' Equality comparer, e.g. for Distinct, that keeps aliased occurrences of one table apart.
      ''' Plain entries still compare by TableID.
      ''' </summary>
      Public Class TableComparerWithAlias
        Implements IEqualityComparer(Of Entry)

        'https://stackoverflow.com/questions/23803704/make-distinct-overriding-hashcode-lt-what-you-want-gt-and-equals-lt-what-you-w
        Public Overloads Function GetHashCode(obj As Entry) As Integer Implements IEqualityComparer(Of Entry).GetHashCode

          ' Hashing by alias for aliased entries keeps the hash consistent with Equals below.
          If TypeOf obj Is EntryWithAlias Then
            Return CType(obj, EntryWithAlias).EntryAlias.GetHashCode
          Else
            Return obj.GetHashCode
          End If

        End Function

        Public Overloads Function Equals(x As Entry, y As Entry) As Boolean Implements IEqualityComparer(Of Entry).Equals

          ' Both arguments are checked because Entry.Equals alone would match an aliased entry to
          ' a plain one by TableID. This way the result does not depend on argument order.
          If TypeOf x Is EntryWithAlias OrElse TypeOf y Is EntryWithAlias Then
            If TypeOf x Is EntryWithAlias AndAlso TypeOf y Is EntryWithAlias Then
              Return CType(x, EntryWithAlias).EntryAlias.Equals(CType(y, EntryWithAlias).EntryAlias)
            Else
              Return False
            End If
          Else
            Return x.Equals(y)
          End If

        End Function

      End Class

      ''' <summary>
      ''' Vertrieb tables always use the connected user's UID and ignore strOwner. Produkt, Mandant
      ''' and Mandator turn an empty owner into Nothing. System and mimevel return fixed names.
      ''' Unknown passes strOwner through unchanged, even when empty.
      ''' </summary>
      Readonly Property DefaultOwner(Optional strOwner As String = Nothing) As String
        Get
          Select Case OwnerType
            Case enOwnerType.enOwnerVertrieb
              Return mdGlobals.Settings.DBProps.UID.Value
            Case enOwnerType.enOwnerProdukt
              If String.IsNullOrEmpty(strOwner) Then Return Nothing Else Return strOwner
            Case enOwnerType.enOwnerMandant
              If String.IsNullOrEmpty(strOwner) Then Return Nothing Else Return strOwner
            Case enOwnerType.enOwnerMandator
              If String.IsNullOrEmpty(strOwner) Then Return Nothing Else Return strOwner
            Case enOwnerType.enOwnerSystem
              Return "System"
            Case enOwnerType.enOwnerMimevel
              Return "mimevel"
            Case enOwnerType.enUnknown
              Return strOwner
            Case Else
              Return Nothing
          End Select
        End Get
      End Property

      Readonly Overridable Property DefaultOwner(ri As clRowIdentifier) As String
        Get
          ' For Mandator tables, a row of table H0 uses its own key as the owner.
          If OwnerType = enOwnerType.enOwnerMandator AndAlso ri.TableID = "H0" Then
            Return DefaultOwner(ri.Key)
          Else
            Return DefaultOwner(ri?.Owner)
          End If
        End Get
      End Property

      Function GetDefaultOwner(strOwner As String) As String
        Return DefaultOwner(strOwner)
      End Function

      Function GetDefaultOwner(Optional ri As clRowIdentifier = Nothing) As String
        ' Uses ri.Owner directly, without the H0 key rule of the DefaultOwner property.
        Return DefaultOwner(ri?.Owner)
      End Function

      ''' <summary>
      ''' Returns, per owner value, the row count and an estimated size equal to the average data
      ''' size per row times that count. Example: data "2000 KB" over 100 rows gives 20 per row, and
      ''' an owner with 30 rows gets {30, 600}.
      ''' </summary>
      Function QueryStatisticalTableData(DataBlock As clDataBlock) As Dictionary(Of String, Integer())
        Dim strQuery As String = String.Format(mdGlobals.DBLayer.SQL_SPACEUSED_STRINGFORMAT, mdGlobals.DBLayer.DB_SCHEMA, Me.SQLTableName.ToLower)
        ' Die Query gibt Aufschluss über die Tabellengröße und die Anzahl der Tabellenzeilen (rows)
        ' - size:  Größe der Tabelle (anhand der Tabellenzeile, d.h. anhand der Anzahl der Zeichen aller Felder
        ' - rows:  Anzahl der Tabellenzeilen (so wie count(*) nur wesentlich schneller)
        ' - reserved: Platzreservierung, die auf der Platte liegt
        ' - data: Tatsächlicher Speicherplatzbedarf in KB --> War die Grundlage für den MSSQL, geht aber nicht mit postgres
        ' - index_size: Speicherplatzbedarf des bzw. der Indizes in KB 

        Dim dt As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(strQuery)
        Dim szChars As Double = 0.0

        ' Ausschließlich die Zeichenanzahl relevant (Platte kann das System schnell hochziehen)
        '       It reports back the size, rows (count), free space, and index size of the passed table.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          ' Tabellen können so leer sein (size = 8KB), dass keine Daten, also auch keine Anzahl der zeichen vorhanden ist.
          Dim N = MakeInt(dt.Rows(0)("rows"))
          Dim strData As String = MakeText(dt.Rows(0)("data"))
          ' Bsp.   Data       Size
          '        101.920 kb	468 kb
          If strData.EndsWithCI("KB") Then
            ' Keeps only the number before the first space, dropping the unit.
            strData = strData.Split(" "c)(0)
          End If

          ' Zeichen je Zeile im Schnitt:
          If N > 0 Then
            ' An empty table leaves the per-row size at 0, which avoids division by zero; every
            ' owner's size then becomes 0.
            szChars = CDbl(MakeInt(strData)) / N
          Else
            ' Ausschließlich die Datenzeilen geben eine Vorstellung von der Größe
            szChars = 0.0
          End If

        End If

        ' One query groups all rows by the owner column, so owners without rows do not appear in
        ' the result.
        Dim strSQL As String = $"SELECT {OwnerField.GetSQL} " +
                               $", Count(*) " +
                               $"FROM {mdGlobals.DBLayer.DB_SCHEMA}.{Me.SQLTableName} " +
                               $"GROUP BY {OwnerField.GetSQL}"
        Dim oRes As New Dictionary(Of String, Integer())
        For Each oRow As DataRow In DataBlock.GetDataEngine().GetDataTableFromQuery(strSQL).Rows
          oRes.Add(MakeText(oRow(0)), {MakeInt(oRow(1)), MakeInt(szChars * MakeInt(oRow(1)))})
        Next
        Return oRes
      End Function

      Public Function GetCounterValue(Datablock As clDataBlock) As String
        ' Delegates the counter lookup for this TableID to the data engine.
        Return Datablock.GetDataEngine().CounterValue(Datablock, Me.TableID)
      End Function

      ''' <summary>
      ''' Writes the table's attributes onto oTableNode and returns the same node. Owner types
      ''' without a case here, such as Mandant or Mandator, leave the Owner attribute empty. An
      ''' unknown log type throws after the earlier attributes are already appended. Additional
      ''' attributes must come from oXMl, since XmlAttributeCollection.Append rejects attributes of
      ''' another document.
      ''' </summary>
      Friend Function AddFieldMapAttributes(ByVal oXMl As Xml.XmlDocument, ByVal oTableNode As Xml.XmlNode, Optional colAdditionalAttributes As List(Of Xml.XmlAttribute) = Nothing) As Xml.XmlNode
        Dim oNewAttr As Xml.XmlAttribute
        oTableNode.Attributes.Append(oXMl.CreateAttribute("ID")).InnerText = Me.TableID
        oTableNode.Attributes.Append(oXMl.CreateAttribute("FriendlyName")).InnerText = Me.FriendlyName
        oTableNode.Attributes.Append(oXMl.CreateAttribute("RealName")).InnerText = Me.SQLTableName
        oNewAttr = oTableNode.Attributes.Append(oXMl.CreateAttribute("Owner"))

        Select Case Me.OwnerType
          Case enOwnerType.enOwnerVertrieb : oNewAttr.InnerText = "Vertrieb"
          Case enOwnerType.enOwnerProdukt : oNewAttr.InnerText = "Produkt"
          Case enOwnerType.enOwnerSystem : oNewAttr.InnerText = "System"
          Case enOwnerType.enOwnerMimevel : oNewAttr.InnerText = "Mimevel"
          Case enOwnerType.enUnknown : oNewAttr.InnerText = "Unknown"

        End Select

        oTableNode.Attributes.Append(oXMl.CreateAttribute("Token")).InnerText = Me.Token

        If Not String.IsNullOrEmpty(Me.Icon) Then
          oTableNode.Attributes.Append(oXMl.CreateAttribute("Icon")).InnerText = Me.Icon
        End If

        oNewAttr = oTableNode.Attributes.Append(oXMl.CreateAttribute("Log"))

        Select Case Me.LogType
          Case enLogType.enNone : oNewAttr.InnerText = "none"
          Case enLogType.enNoInserts : oNewAttr.InnerText = "noinserts"
          Case enLogType.enFull : oNewAttr.InnerText = "full"
          Case Else : Throw New MimevelException($"Logtype not set")
        End Select

        If colAdditionalAttributes IsNot Nothing Then colAdditionalAttributes.ForEach(
          Sub(oAttr) oTableNode.Attributes.Append(oAttr))

        Return oTableNode
      End Function

      ''' <summary>
      ''' Identity is TableID alone, which matches GetHashCode. Any Entry subtype with the same
      ''' TableID counts as equal from this side.
      ''' </summary>
      Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj IsNot Entry Then
          Return (False)
        Else
          If Me.TableID = CType(obj, Entry).TableID Then
            Return True
          Else
            Return (False)
          End If

        End If
      End Function

      Public Overrides Function GetHashCode() As Integer
        Return Me.TableID.GetHashCode
      End Function

    End Class

    ''' <summary>
    ''' Entry whose identity, ordering and hash come from its alias instead of its TableID.
    ''' </summary>
    <DebuggerDisplay("TableMap.EntryWithAlias alias={EntryAlias} id={TableID} token={Token} table={SQLTableName}")>
    Public Class EntryWithAlias
      Inherits Entry

      Private moAlias As clAlias
      Public Property EntryAlias() As String
        Get
          Return moAlias?.Value
        End Get
        Set(value As String)
          ' The getter returns the Value of the stored clAlias, so it reads Nothing until an alias
          ' is set.
          moAlias = New clAlias(value)
        End Set
      End Property
      Public Sub New(oTablemapEntry As Entry, strAliasValue As String)
        ' Takes TableID, table name, field map and owner type from the source entry. The cache of
        ' derived field lists starts empty for each instance.
        MyBase.New(oTablemapEntry.TableID, oTablemapEntry.SQLTableName, oTablemapEntry.FieldMap, oTablemapEntry.OwnerType)
        Me.Fields = oTablemapEntry.Fields
        EntryAlias = strAliasValue
      End Sub
      Public Overrides Function CompareTo(obj As Object) As Integer
        ' Against any non-aliased object this returns 1, so it ranks above it.
        If Not TypeOf obj Is EntryWithAlias Then
          Return 1
        Else
          Return EntryAlias.CompareTo(CType(obj, EntryWithAlias).EntryAlias)
        End If
      End Function
      Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is EntryWithAlias Then
          Return False
        Else
          Return EntryAlias.Equals(CType(obj, EntryWithAlias).EntryAlias)
        End If
      End Function
      Public Overrides Function GetHashCode() As Integer
        ' Hashing by alias matches Equals, so two aliases of one table hash apart.
        Return EntryAlias.GetHashCode
      End Function

    End Class

  End Class

  Partial Public Class JoinMapEntry
    ''' <summary>
    ''' Source side of the join; GetPossibleJoin puts this table's join field in Field1 and its
    ''' owner field in Owner1.
    ''' </summary>
    Public Table1 As String
    Public Field1 As String
    Public Owner1 As String
    ''' <summary>
    ''' Target side; Field2 and Owner2 take the target table's key and owner fields.
    ''' </summary>
    Public Table2 As String
    Public Field2 As String
    Public Owner2 As String
    ''' <summary>
    ''' Taken from element 1 of a triple-join row. Chain searches skip any entry where it is set.
    ''' </summary>
    Public Table2Field As String
    Public Table2FieldReverse As String
    Public UseForUI As Boolean
    Public BlockDelete As Boolean
    Public BlockDeleteRev As Boolean
    Public IsReference As Boolean
    Public IsOptional As Boolean
    Public CreateIndex As Boolean 'Erhöht die Performance, aber neue Datensätze die in eine temp Tabelle besser als normale Tabellen

    ''' <summary>
    ''' Maps positionally onto the full constructor, passing Nothing as Table2Field and False as
    ''' BlockDeleteRev. It reports the deprecation once.
    ''' </summary>
    <Obsolete("use constructor with strTable2Field")>
    Sub New(strTable1 As String, strTable2 As String, strField1 As String, strField2 As String, strOwner1 As String, strOwner2 As String, bUseForUI As Boolean, bBlockDelete As Boolean, bIsReference As Boolean, bIsOptional As Boolean, bCreateIndex As Boolean)
      Me.New(strTable1, strTable2, strField1, strField2, strOwner1, strOwner2, Nothing, bUseForUI, bBlockDelete, False, bIsReference, bIsOptional, bCreateIndex)
      Call ShowDeprecationErrorOnce("mdFieldMap.JoinMapEntry.New")
    End Sub

    ''' <summary>
    ''' Leaves every field at its default for field-by-field initialisation.
    ''' </summary>
    Sub New()

    End Sub

  End Class

#End Region

End Module
End Namespace
