''' <summary>
''' Contains methods to load and store lookup values from/to the database.
''' </summary>
Public Class clLookupList
    ''' <summary>
    ''' Loaded lookup lists keyed by group name; the dictionary uses the default case-sensitive
    ''' comparer, so lookups that must ignore case go through GetLookupList instead of the indexer.
    ''' Fill clears it, which also drops lists that were built lazily from enum factories.
    ''' </summary>
    Private Lists As New Dictionary(Of String, clList)
    ''' <summary>
    ''' Cached enum query results keyed by clDataListFactory.Key, shared by FillEnumList and
    ''' GetList(oDLF); Fill never clears it, so a cached result lasts as long as this object.
    ''' </summary>
    Private ListData As New Dictionary(Of String, clDataEngine.clGetListData)
    ''' <summary>
    ''' Enum list factories registered by Fill under both the group name and the factory key; Fill
    ''' overwrites entries but never removes them.
    ''' </summary>
    Private ListGenerators As New Dictionary(Of String, clDataListFactory)
    ''' <summary>
    ''' Set by LoadDefaultList while it saves default rows, so that any Fill call made during that
    ''' time returns without reloading half-written data.
    ''' </summary>
    Private mbBlockUpdates As Boolean = False

    ''' <summary>
    ''' Lists are loaded first, so CheckDefaultLists can tell which of its fields' lookups are still
    ''' missing.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock)
        Fill(oDataBlock)
        CheckDefaultLists(oDataBlock)
    End Sub

    ''' <summary>
    ''' Lädt Nachschlagslisten
    ''' </summary>
    Public Sub Fill(ByVal oDataBlock As clDataBlock)
        ' While LoadDefaultList is running, reloading is skipped; LoadDefaultList calls Fill
        ' itself once it finishes.
        If mbBlockUpdates Then
            Exit Sub
        End If
        Try
            ' All groups are rebuilt from the database, so entries added through AddItem appear
            ' again only if they were saved.
            Lists.Clear()


            'Alle definierten Listen abrufen (Feld 79000)
            Dim oSQLQuery As New clSQLQueryNew(enSqlFlags.None)
            oSQLQuery.Fields.Add("79000")
            oSQLQuery.Where.AddSimplePart("79999", xtbl.LG.Table.DefaultOwner)
            Dim DT As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery(oSQLQuery)

            For Each oRow As DataRow In DT.Rows
                ' An empty list is created for every defined group before any entries are read. A
                ' duplicate group name makes Add throw, and the outer handler then ends the whole
                ' fill.
                Lists.Add(MakeText(oRow.Item(0)), New clList)
            Next

            oSQLQuery = New clSQLQueryNew(enSqlFlags.None)
            oSQLQuery.Fields.AddRange({"79000", "79801", "73801", "73802", "73000", "73803", "73805", "73804", "73806"})
            oSQLQuery.Where.AddSimplePart("79999", xtbl.LG.Table.DefaultOwner)
            ' Rows come back ordered by group, then by columns 73806, 73803 and 73801, and AddItem
            ' appends them, so each list keeps that order without sorting later.
            oSQLQuery.Sort.Add("79000")
            oSQLQuery.Sort.Add("73806")
            oSQLQuery.Sort.Add("73803")
            oSQLQuery.Sort.Add("73801")

            DT = oDataBlock.GetDataEngine.GetDataTableFromQuery(oSQLQuery)
            Dim strGroup As String
            Dim strKey As String
            Dim strCaption As String
            Dim strID As String
            For Each oRow As DataRow In DT.Rows
                strGroup = MakeText(oRow(0))
                ' Columns follow the AddRange order above: 0 is the group, 1 is the flag, 2 is the
                ' key, 3 is the caption and 4 is the ID. Only key and caption pass through Decode,
                ' and the caption is also translated with _T.
                strKey = Decode(MakeText(oRow(2)))
                strCaption = _T(Decode(MakeText(oRow(3))))
                strID = MakeText(oRow(4))
                Try
                    ' If a row's group was not returned by the first query, Lists(strGroup)
                    ' throws. That row is logged and skipped, and the loop goes on with the next
                    ' row.
                    Lists(strGroup).AddItem(New clLookupEntry(strGroup, strID, strKey, strCaption) With {
                        .Sort = MakeText(oRow(5)),
                        .AdditionalText = MakeText(oRow(6)),
                        .Hidden = MakeBool(oRow(7)),
                        .Category = MakeText(oRow(8))
                    })
                    ' The flag is set again for every row, so the value from the last row of a
                    ' group is the one that stays.
                    Lists(strGroup).Flag = MakeBool(oRow.Item(1))
                Catch ex As Exception
                    LogError("clLookupList", "Exception in Fill at Lists(strGroup).AddItem(...) for key = '" & strKey & "' and caption = '" & strCaption & "'", ex.ToString)
                End Try
            Next

            oSQLQuery = New clSQLQueryNew(enSqlFlags.None)
            oSQLQuery.Fields.AddRange({"B9000", "B9800"})
            ' The B9 group is built from its own table. Each entry uses the key as its ID as well,
            ' and the caption is translated but not decoded.
            Lists.Add("B9", New clList)

            DT = oDataBlock.GetDataEngine.GetDataTableFromQuery(oSQLQuery)
            For Each oRow As DataRow In DT.Rows
                Dim B9Group As String = "B9"
                Dim B9Key As String = MakeText(oRow(0))
                Dim B9Caption As String = _T(MakeText(oRow(1)))
                Try
                    Lists(B9Group).AddItem(New clLookupEntry(B9Group, B9Key, B9Key, B9Caption))
                Catch ex As Exception
                    LogError("clLookupList", "Exception in Fill at Lists(strGroup).AddItem(...) for key = '" & B9Key & "' and caption = '" & B9Caption & "'", ex.ToString)
                End Try
            Next

            ' Each distinct parameter of the form "enum,<name>" yields one factory. For example,
            ' "enum,Colors" gives the group name "Colors". Such lists are only queried when first
            ' requested, through GetLookupList.
            For Each oRow As DataRow In oDataBlock.GetDataEngine.GetDataTableFromQuery("SELECT FL_Parameters FROM Config_FL_FieldMap WHERE FL_Parameters Like 'enum,%' GROUP BY FL_Parameters").Rows
                Dim strListFactory As String = MakeText(oRow.Item(0))
                Dim strGroupName As String = strListFactory.Substring("enum,".Length)
                Dim oDLF As New clDataListFactory(oDataBlock, New clTagHandler(strListFactory), Nothing, "clLookupList.Fill")
                ListGenerators(strGroupName) = oDLF
                ListGenerators(oDLF.Key) = oDLF
            Next

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Function FillEnumList(strGroup As String, oDLF As clDataListFactory) As clList
        ' A list that already exists, possibly an empty one left by an earlier failure, is
        ' returned without querying again.
        If Lists.ContainsKey(strGroup) Then
            Return Lists.Item(strGroup)
        Else
            Dim strKey As String = ""
            Dim strCaption As String = ""
            ' The list is registered before the query runs, so if the query fails the empty list
            ' stays in place and later lookups return it. Only this call returns Nothing.
            Lists.Add(strGroup, New clList)

            Try
                Dim oData = oDLF.Query
                ' The raw query result is cached too, so a later GetList(oDLF) for the same key
                ' reuses it.
                ListData(oDLF.Key) = oData

                For Each oRow As clRowData In oData.Rows
                    strKey = oRow.Key
                    strCaption = oRow.ComboText
                    Lists(strGroup).AddItem(New clLookupEntry(strGroup, strKey, strKey, strCaption))
                Next

                Lists(strGroup).Flag = oDLF.CheckIfFlag
                Return Lists.Item(strGroup)
            Catch ex As Exception
                LogError("clLookupList", "Exception in Fill at Lists(strGroup).AddItem(...) for key = '" & strKey & "' and caption = '" & strCaption & "'", ex.ToString)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Filters are applied to copies made by FindAll, so the stored list is never changed. An empty
    ''' category means no category filter, and an unknown group gives Nothing.
    ''' </summary>
    Public Function GetList(ByVal strGroup As String, Optional ByVal bExcludeHiddenEntries As Boolean = False, Optional ByVal strCategory As String = "") As List(Of clLookupEntry)
        Dim lstResult = GetLookupList(strGroup)?.Items
        If IsNotEmpty(strCategory) Then
            lstResult = lstResult?.FindAll(Function(oLookupEntry) oLookupEntry.Category = strCategory)
        End If
        If bExcludeHiddenEntries Then
            lstResult = lstResult?.FindAll(Function(oLookupEntry) Not oLookupEntry.Hidden)
        End If
        Return lstResult
    End Function

    Private Function GetLookupList(ByVal strGroup As String) As clList
        ' Group names are compared without regard to case by walking the entries, because the
        ' dictionary itself matches case exactly.
        For Each oList As KeyValuePair(Of String, clList) In Lists
            If oList.Key.EqualsCI(strGroup) Then
                Return oList.Value
            End If
        Next

        For Each oList As KeyValuePair(Of String, clDataListFactory) In ListGenerators
            If oList.Key.EqualsCI(strGroup) Then
                ' On a first request for an enum group, the list is built and stored under the
                ' spelling the caller used.
                Return FillEnumList(strGroup, oList.Value)
            End If
        Next

        Return Nothing
    End Function

    Public Function GetList(oDLF As clDataListFactory) As clDataEngine.clGetListData
        ' Only enum factories are cached; any other type runs its query on every call.
        If oDLF.Type = "enum" Then
            If Not ListData.ContainsKey(oDLF.Key) Then
                ListData(oDLF.Key) = oDLF.Query
            End If
            Return ListData(oDLF.Key)
        Else
            Return oDLF.Query
        End If
    End Function

    Public Function GetDescription(ByVal strGroup As String, ByVal nKey As Integer) As String
        Return GetDescription(strGroup, nKey.ToString)
    End Function

    ''' <summary>
    ''' Default entries are loaded only when the key is not found and the group does not exist at
    ''' all. LoadDefaultList always leaves at least an empty list behind, so this reload happens
    ''' only once for each group.
    ''' </summary>
    Public Function GetDescription(oDataBlock As clDataBlock, strGroup As String, nKey As Integer) As String
        Dim strDescription = GetDescription(strGroup, nKey.ToString)
        'Load default lists in normal data?
        If strDescription Is Nothing AndAlso GetList(strGroup) Is Nothing Then
            LoadDefaultList(oDataBlock, strGroup)
            strDescription = GetDescription(strGroup, nKey.ToString)
        End If
        Return strDescription
    End Function

    ''' <summary>
    ''' Any exception while looking up, including from building an enum list, becomes Nothing, just
    ''' like an unknown group or key.
    ''' </summary>
    Public Function GetDescription(ByVal strGroup As String, ByVal strKey As String) As String
        Try
            Dim oList As clList = Nothing
            oList = GetLookupList(strGroup)
            If oList Is Nothing Then
                Return Nothing
            Else
                Return oList.GetDescription(strKey)
            End If
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetDescriptionForDbValue(ByVal strGroup As String, ByVal strKey As String) As String
        Dim oList As clList = Nothing
        oList = GetLookupList(strGroup)
        If oList Is Nothing Then
            Return Nothing
        Else
            ' For flag lists, the stored value is treated as an integer. The caption of each entry
            ' whose key passes IsBitSet against it is joined with ", " in list order. For example,
            ' if the entries with captions "A" and "C" pass, the result is "A, C". If none pass,
            ' the result is an empty string, not Nothing.
            If oList.Flag Then
                Dim value As Integer = MakeInt(strKey)
                Dim oSB As New Text.StringBuilder
                For Each oEntry In oList.Items
                    If IsBitSet(value, MakeInt(oEntry.Key)) Then
                        If oSB.Length > 0 Then
                            oSB.Append(", ")
                        End If
                        oSB.Append(oEntry.Caption)
                    End If
                Next
                Return oSB.ToString
            Else
                Return GetDescription(strGroup, strKey)
            End If
        End If
    End Function

    ''' <summary>
    ''' Captions are compared without regard to case, and the first matching entry's key is
    ''' returned.
    ''' </summary>
    Public Function GetKeyByDescription(ByVal strGroup As String, ByVal strDesc As String) As String
        Try
            Dim oList As clList = GetLookupList(strGroup)
            If oList Is Nothing Then
                Return Nothing
            Else
                Return oList.GetKeyByDescription(strDesc)
            End If
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerDisplay("clLookupEntry group={Group} key={Key} caption={Caption} category={Category}")>
    Public Class clLookupEntry
        Public Group As String
        Public ID As String
        Public Key As String
        Public Caption As String
        Public AdditionalText As String
        Public Sort As String
        Public Category As String
        Public Hidden As Boolean = False
        ''' <summary>
        ''' Fill passes sort, category and hidden through the initializer, while AddItem passes them
        ''' through these optional parameters.
        ''' </summary>
        Public Sub New(ByVal strGroup As String, ByVal strID As String, ByVal strKey As String, ByVal strCaption As String, Optional ByVal strSort As String = "", Optional ByVal strCategory As String = "", Optional ByVal bHidden As Boolean = False)
            Group = strGroup
            ID = strID
            Key = strKey
            Caption = strCaption
            Sort = strSort
            Category = strCategory
            Hidden = bHidden
        End Sub
    End Class

    ''' <summary>
    ''' Flag marks a list whose values are bit sets; it is read by GetDescriptionForDbValue and
    ''' IsFlag.
    ''' </summary>
    Private Class clList
        Public Items As New List(Of clLookupEntry)
        Public Flag As Boolean

        Public Sub AddItem(ByVal oEntry As clLookupEntry)
            Items.Add(oEntry)
        End Sub

        Public Function GetDescription(ByVal strKey As String) As String
            Dim oItem As clLookupEntry = GetItem(strKey)
            If oItem Is Nothing Then
                Return Nothing
            Else
                Return oItem.Caption
            End If
        End Function
        Public Function ContainsKey(ByVal strKey As String) As Boolean
            Dim oItem As clLookupEntry = GetItem(strKey)
            If oItem Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Function GetItem(ByVal strKey As String) As clLookupEntry
            ' Keys are compared with "=" as strings, so case matters, and the first of any
            ' duplicate keys wins.
            Return Items.Find(Function(x) x.Key = strKey)
        End Function

        Public Function GetKeyByDescription(ByVal strDesc As String) As String
            For Each oListEntry In Items
                If oListEntry.Caption.EqualsCI(strDesc) Then
                    Return oListEntry.Key
                End If
            Next
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Fügt einen neuen Eintrag zur Nachschlagsliste hinzu, sofern noch nicht vorhanden
    ''' </summary>
    Public Sub AddItem(ByVal oDataBlock As clDataBlock, ByVal strGroup As String, ByVal strKey As String, ByVal strCaption As String, Optional ByVal strSort As String = "", Optional strCategory As String = "", Optional bHidden As Boolean = False)
        ' Only groups that are already loaded, with exact case, get new entries; an unknown group
        ' is ignored without an error, and so is a key that already exists. The row is saved to
        ' the database before the in-memory entry is added. That entry uses the key as its ID,
        ' whereas Fill uses column 73000.
        Dim oList As clList = Nothing
        Lists.TryGetValue(strGroup, oList)
        If Not oList Is Nothing Then
            If Not oList.ContainsKey(strKey) Then
                Dim oRD As New clRowData(New clRowIdentifier(xtbl.LL.Table.GetCounterValue(oDataBlock), xtbl.LL.Table.DefaultOwner, xtbl.LL.Table))
                oRD.Status = clRowData.enRowStatus.enPreparedForAdding
                oRD.SetFieldData("73679", strGroup)
                oRD.SetFieldData("73802", strCaption)
                oRD.SetFieldData("73801", strKey)
                oRD.SetFieldData("73804", bHidden)
                If IsNotEmpty(strSort) Then oRD.SetFieldData("73803", strSort)
                If IsNotEmpty(strCategory) Then oRD.SetFieldData("73806", strCategory)
                oRD.Save(oDataBlock)
                oList.AddItem(New clLookupEntry(strGroup, strKey, strKey, strCaption, strSort, strCategory, bHidden))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists(lookup) matches case exactly and throws for groups that are not loaded yet. The
    ''' fallback builds the list through GetList and then reads the flag again. If that fails too,
    ''' False is returned, and the logged stack trace is the one from the first exception.
    ''' </summary>
    Public Function IsFlag(ByVal lookup As String) As Boolean
        Try
            Return Lists(lookup).Flag
        Catch ex As Exception
            Try
                GetList(lookup)
                Return Lists(lookup).Flag
            Catch ex1 As Exception
                LogWarning("clLookuplist.IsFlag", "flag property for lookup " + lookup + " cannot be returned correct", ex.StackTrace)
                Return False
            End Try
        End Try
    End Function

    Public Sub CheckDefaultLists(oDataBlock As clDataBlock)
        Dim lstLookupFields = {"B0892", "19800"}
        ' For each of these two fields that has a lookup, the default list is loaded if no list is
        ' found for it.
        For Each strField In lstLookupFields
            Dim oField = FieldMap(strField)
            If oField.HasLookup AndAlso GetList(oField.Lookup) Is Nothing Then
                LoadDefaultList(oDataBlock, oField.Lookup)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads missing entries from the default database. May be called from context menu in list.
    ''' </summary>
    Public Sub LoadDefaultList(oDataBlock As clDataBlock, strGroup As String)
        Try
            ' The flag is set before taking the lock, so Fill calls made in between are already
            ' blocked. The Finally block clears it even if an error occurs.
            mbBlockUpdates = True
            SyncLock Me
                Dim oDefaults = clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
                For Each oDelement In oDefaults
                    For Each oRD In oDelement.Rows
                        Select Case oRD.TableID
                            Case "73"
                                ' An entry row is saved only when it belongs to the group, its
                                ' identifier is not in the database yet, and the count of rows
                                ' with the same group and key is falsy. This keeps existing
                                ' entries from being duplicated.
                                If oRD.FieldData("73679").ValueString.EqualsCI(strGroup) Then
                                    If Not oDataBlock.GetDataEngine.CheckIDExists(oRD.Identifier) Then
                                        If Not MakeBool(clDataEngine.GetDom(oDataBlock, "73000", enDOMFunction.DOMCount, "73679," & strGroup & "&73801," & oRD.FieldData("73801").ValueString)) Then
                                            clDefaultEntries.Save(oDataBlock, oRD, xtbl.LL.Table.DefaultOwner)
                                        End If
                                    End If
                                End If
                            Case "79"
                                ' Group definition rows are saved without an existence check.
                                If oRD.FieldData("79000").ValueString.EqualsCI(strGroup) Then
                                    Dim oField = oRD.FieldData("79800")
                                    ' The literal two-character sequence backslash-n in column
                                    ' 79800 is turned into real line breaks before saving.
                                    If oField.ValueString.ContainsCI("\n") Then
                                        oField.Value = oField.ValueString.Replace("\n", vbCrLf)
                                        oRD.SetFieldData(oField)
                                    End If
                                    clDefaultEntries.Save(oDataBlock, oRD, xtbl.LG.Table.DefaultOwner)
                                End If
                        End Select
                    Next
                Next
            End SyncLock
        Catch ex As Exception
            ShowError(ex)
        Finally
            mbBlockUpdates = False
            ' The reload always runs, even after an error, so the new defaults become visible.
            Fill(oDataBlock) 'reload list
            ' An empty list is added if the group is still missing, so callers such as
            ' GetDescription do not try to load defaults again for the same group.
            If GetList(strGroup) Is Nothing Then
                'Liste oder Eintrag existiert nicht
                '.. entweder ist ein falscher Schlüssel im Datensatz enthalten oder die zugehörige Liste ist nicht definiert/geladen
                Lists.Add(strGroup, New clList)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Zeigt den Dialog zum Anlegen/  Bearbeiten einer Nachschlagsliste an.
    ''' </summary>
    ''' <param name="oParent">Optional ein Objekt von dem die Dialogposition abgefragt werden kann.</param>
    Friend Function ShowEditDialog(strGroup As String, Optional oParent As clFormWrapper = Nothing) As Boolean
        Dim oDB = clDataEngine.GetNewDataBlock("FillControlList:EditLookup")
        Dim oPane = frmFrameCustomForms.GetLLPane()
        oParent = If(oParent, CType(GetRunningMainForm(), clFormWrapper))
        ' The data block and pane are created before the rights checks, and False is returned as
        ' soon as either right is missing.
        If Not RightsManager.CheckRight("TabMainNachschlagslisten", "") Then Return False
        If Not RightsManager.CheckRight(oPane, "Konfiguration Nachschlagslisten") Then Return False


        Dim oDataPaneDlg = New frmDataPaneDialog(oDB, "Nachschlagsliste bearbeiten", oPane, True) With {.Icon = SoftwareIcon}
        ' The group's spelling as stored in column 79000 is used if a row is found; otherwise the
        ' argument is kept as it was given.
        strGroup = Coalesce({MakeText(oDB.GetDom("79000", enDOMFunction.DOMFirst, "79000," & strGroup)), strGroup})
        Dim optDialogResult As System.Windows.Forms.DialogResult = oDataPaneDlg.ShowAndFill(New clRowIdentifier(strGroup, xtbl.LG.Table.DefaultOwner, xtbl.LG.Table), True, Nothing, oParent)
        ' True is returned only after OK, and only after the dialog's data has been saved; any
        ' other result saves nothing.
        If optDialogResult <> System.Windows.Forms.DialogResult.OK Then
            Return False
        Else
            oDataPaneDlg.Save()
            Return True
        End If
    End Function
End Class

Public Class clManualValues
End Class
