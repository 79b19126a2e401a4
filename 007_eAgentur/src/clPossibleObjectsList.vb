''' <summary>
''' Eine Liste aller für einen Serienbrief anwählbaren Objekte
''' </summary>
Public Class clPossibleObjectsList
    Inherits Dictionary(Of mdFieldmap.TableMap.Entry, Dictionary(Of String, clRecipient))

    ''' <summary>
    ''' Holds the columns whose names start with "ZusInfo_", in the order they appear in the table;
    ''' only the first two are copied into each recipient.
    ''' </summary>
    Private mlstZusatzInfos As New List(Of DataColumn)

    ''' <summary>
    ''' Konstruktor erzeugt Liste der Anschriftoptionen aus übergebener Abfrage
    ''' </summary>
    ''' <param name="DataBlock">zugrundeliegender DatenBlock</param>
    ''' <param name="oDataTable">Datentabelle</param>
    Public Sub New(DataBlock As clDataBlock, oDataTable As DataTable)
        ' Collects one key column, one owner column and the name columns for each table found in
        ' the query, before any rows are read.
        Dim dctTablePairs As New Dictionary(Of mdFieldmap.TableMap.Entry, ColumnPair)

        ' With no table, the dictionary stays empty and no error is raised.
        If oDataTable IsNot Nothing Then

            Try
                For Each oCol As DataColumn In oDataTable.Columns
                    ' Columns whose real name maps to a known field are assigned to their table;
                    ' all others go to the else branch, where only the "ZusInfo_" and
                    ' "Beschreibung_" prefixes are used.
                    Dim strFieldID = DataBlock.FieldMap.FieldIDbyRealName(oCol.ColumnName)
                    If Not String.IsNullOrEmpty(strFieldID) AndAlso DataBlock.FieldMap.ContainsKey(strFieldID) Then
                        Dim oFld = DataBlock.FieldMap(strFieldID)
                        Dim oTable = oFld.Table
                        If Not dctTablePairs.ContainsKey(oTable) Then dctTablePairs.Add(oTable, New ColumnPair)
                        ' Field "20003" is handled like an owner field because it is not the key
                        ' field; if a table has both, the later column overwrites Owner.
                        If oFld Is oFld.Table.KeyField OrElse oFld Is oFld.Table.OwnerField OrElse oFld.FieldID = "20003" Then
                            If oFld Is oFld.Table.KeyField Then
                                dctTablePairs.Item(oTable).Key = oCol
                            Else
                                dctTablePairs.Item(oTable).Owner = oCol
                            End If
                        Else
                            ' Only the first three other columns of a table become name parts;
                            ' field "B0890" is added even past that limit. For example, with Name,
                            ' Vorname, Ort and Strasse, Strasse is dropped.
                            If dctTablePairs(oTable).NameCol.Count < 3 OrElse oFld.FieldID.IsAnyOf({"B0890"}) Then dctTablePairs(oTable).NameCol.Add(oCol)
                        End If
                    Else
                        If oCol.ColumnName.StartsWithCI("ZusInfo_") Then
                            mlstZusatzInfos.Add(oCol)
                        ElseIf oCol.ColumnName.StartsWithCI("Beschreibung_") Then
                            ' The prefix check guarantees an underscore, so index 1 exists:
                            ' "Beschreibung_KU" yields "KU". Any text after a second underscore is
                            ' ignored.
                            Dim strTable = oCol.ColumnName.Split("_")(1)
                            If TableMap.ContainsKey(strTable) Then
                                Dim oTable = TableMap(strTable)
                                If Not dctTablePairs.ContainsKey(oTable) Then dctTablePairs.Add(oTable, New ColumnPair)
                                ' Description columns skip the three-column limit and can create a
                                ' table entry that has no key column yet.
                                dctTablePairs(oTable).NameCol.Add(oCol)
                            End If
                        Else
                            'Ignorieren
                        End If
                    End If
                Next

                ' VT rows borrow the name columns of AD when new addresses are on and AD is
                ' present, otherwise those of KU. This runs before KU itself is extended below, so
                ' VT never receives AD's columns twice.
                If dctTablePairs.ContainsKey(xtbl.VT.Table) AndAlso dctTablePairs.ContainsKey(xtbl.KU.Table) Then
                    If Settings.DBProps.UseNewAddresses.Value AndAlso dctTablePairs.ContainsKey(xtbl.AD.Table) Then
                        dctTablePairs(xtbl.VT.Table).NameCol.AddRange(dctTablePairs(xtbl.AD.Table).NameCol)
                    Else
                        dctTablePairs(xtbl.VT.Table).NameCol.AddRange(dctTablePairs(xtbl.KU.Table).NameCol)
                    End If
                End If
                ' BN takes name columns the same way as VT.
                If dctTablePairs.ContainsKey(xtbl.BN.Table) AndAlso dctTablePairs.ContainsKey(xtbl.KU.Table) Then
                    If Settings.DBProps.UseNewAddresses.Value AndAlso dctTablePairs.ContainsKey(xtbl.AD.Table) Then
                        dctTablePairs(xtbl.BN.Table).NameCol.AddRange(dctTablePairs(xtbl.AD.Table).NameCol)
                    Else
                        dctTablePairs(xtbl.BN.Table).NameCol.AddRange(dctTablePairs(xtbl.KU.Table).NameCol)
                    End If
                End If

                ' With new addresses, AD's name columns are appended to every listed table that is
                ' present; this must come after the VT and BN steps.
                If Settings.DBProps.UseNewAddresses.Value AndAlso dctTablePairs.ContainsKey(xtbl.AD.Table) Then
                    If dctTablePairs.ContainsKey(xtbl.KU.Table) Then dctTablePairs(xtbl.KU.Table).NameCol.AddRange(dctTablePairs(xtbl.AD.Table).NameCol)
                    If dctTablePairs.ContainsKey(xtbl.BE.Table) Then dctTablePairs(xtbl.BE.Table).NameCol.AddRange(dctTablePairs(xtbl.AD.Table).NameCol)
                    If dctTablePairs.ContainsKey(xtbl.ID.Table) Then dctTablePairs(xtbl.ID.Table).NameCol.AddRange(dctTablePairs(xtbl.AD.Table).NameCol)
                    If dctTablePairs.ContainsKey(xtbl.VE.Table) Then dctTablePairs(xtbl.VE.Table).NameCol.AddRange(dctTablePairs(xtbl.AD.Table).NameCol)
                End If

                ' Every collected table gets an inner dictionary, even one whose rows are all
                ' skipped later, so GetNumberOfObjects returns 0 for it rather than missing it.
                For Each oItem In dctTablePairs
                    Dim dctObjects = Add(oItem.Key)
                    Dim intName As Integer? = Nothing
                    ' A search column, or field "B0890" for table "B0", replaces the composed name
                    ' entirely when present in the query.
                    If oItem.Key.ContainsSearchColumn AndAlso oDataTable.Columns.Contains(oItem.Key.SearchField.RealFieldName) Then
                        intName = oDataTable.Columns.IndexOf(oItem.Key.SearchField.RealFieldName)
                    ElseIf oItem.Key.TableID = "B0" AndAlso oDataTable.Columns.Contains(FieldMap("B0890").RealFieldName) Then
                        intName = oDataTable.Columns.IndexOf(FieldMap("B0890").RealFieldName)
                    End If

                    For Each oRow As DataRow In oDataTable.Rows
                        ' Without a key column a table yields no objects.
                        If oItem.Value.Key IsNot Nothing Then
                            Dim strObjectKey = MakeText(oRow(oItem.Value.Key))
                            Dim strObjectOwner = ""
                            ' When the query lacks an owner column, the table's default owner is
                            ' used for every row.
                            If oItem.Value.Owner Is Nothing Then
                                strObjectOwner = oItem.Key.DefaultOwner
                            Else
                                strObjectOwner = MakeText(oRow(oItem.Value.Owner))
                            End If

                            ' Rows with an empty owner are skipped.
                            If Not String.IsNullOrEmpty(strObjectOwner) Then
                                Dim strObjectName = ""
                                If intName.HasValue Then
                                    strObjectName = MakeText(oRow(intName.Value))
                                Else
                                    For i = 0 To oItem.Value.NameCol.Count - 1
                                        ' Name parts are joined with ", " in column order,
                                        ' including empty ones: "Meier", "", "Berlin" gives
                                        ' "Meier, , Berlin".
                                        strObjectName &= IIf(i > 0, ", ", "") & MakeText(oRow(oItem.Value.NameCol(i)))
                                    Next
                                End If
                                ' Missing extra-info columns leave the values as Nothing, not as
                                ' empty strings.
                                Dim strZusatzBezeichnung1 = If(mlstZusatzInfos.Count > 0, MakeText(oRow(mlstZusatzInfos(0))), Nothing)
                                Dim strZusatzBezeichnung2 = If(mlstZusatzInfos.Count > 1, MakeText(oRow(mlstZusatzInfos(1))), Nothing)
                                Dim oObject As New clRecipient(strObjectKey, strObjectOwner, oItem.Key, strObjectName, strZusatzBezeichnung1, strZusatzBezeichnung2)
                                ' When two rows produce the same FullID, the first row wins and
                                ' later ones are dropped silently.
                                If Not dctObjects.ContainsKey(oObject.FullID) Then dctObjects.Add(oObject.FullID, oObject)
                            End If
                        End If
                    Next

                Next

            Catch ex As Exception
                ' On any error, the message is shown and the constructor still finishes, leaving
                ' the tables filled before the failure.
                mdTools.ShowError(ex, Nothing, True)
            End Try

        End If

    End Sub

    Public ReadOnly Property ZusatzInfoColumns As List(Of DataColumn)
        Get
            ' Returns the internal list itself, so changes made by callers affect this object.
            Return mlstZusatzInfos
        End Get
    End Property

    ''' <summary>
    ''' Anzahl der Objekte einer bestimmten Tabelle
    ''' </summary>
    Public Function GetNumberOfObjects(oTable As mdFieldmap.TableMap.Entry) As Integer
        ' An unknown table counts as zero objects rather than raising an error.
        If ContainsKey(oTable) Then
            Return Me(oTable).Count
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Ermittelt alle Objekte einer bestimmten Tabelle
    ''' </summary>
    Public Function GetObjects(strTable As String) As Dictionary(Of String, clRowIdentifier)
        ' Resolves the table by its ID through TableMap, then delegates to the entry overload.
        Return GetObjects(TableMap(strTable))
    End Function

    ''' <summary>
    ''' Ermittelt alle Objekte einer bestimmten Tabelle
    ''' </summary>
    Public Function GetObjects(oTable As mdFieldmap.TableMap.Entry) As Dictionary(Of String, clRowIdentifier)
        ' Builds a new dictionary typed to the base class, so adding or removing entries in it
        ' leaves this list unchanged, while the recipient objects themselves are shared.
        Dim dctObjects As New Dictionary(Of String, clRowIdentifier)
        If ContainsKey(oTable) Then
            ' Keys are the recipients' FullID values, as stored by the constructor.
            For Each oItem In Me(oTable)
                dctObjects.Add(oItem.Key, oItem.Value)
            Next
        End If
        Return dctObjects
    End Function

    ''' <summary>
    ''' Ermittelt alle Objekte einer bestimmten Tabelle
    ''' </summary>
    Public Function GetObjectBindingList(oTable As mdFieldmap.TableMap.Entry) As clBindingListView(Of clRecipient)
        ' Each call returns a new list, but it holds the same recipient instances, so checking an
        ' item there changes it here too.
        Dim oBindingList As New clBindingListView(Of clRecipient)
        If ContainsKey(oTable) Then oBindingList.AddRange(Me(oTable).Values)
        Return oBindingList
    End Function

    ''' <summary>
    ''' Does not use any instance state; each row becomes one participant with no name and no extra
    ''' info.
    ''' </summary>
    Public Shared Function GetParticipantBindingList(oTabele As List(Of clRowData)) As clBindingListView(Of clEventParticipant)
        Dim oBindingList As New clBindingListView(Of clEventParticipant)
        For Each oRowData In oTabele
            Dim oParticipant As New clEventParticipant(oRowData)
            oBindingList.Add(oParticipant)
        Next
        Return oBindingList
    End Function

    ''' <summary>
    ''' Shadows the base Add so a table is registered with a new empty inner dictionary that the
    ''' caller fills; adding a table that already exists throws, as Dictionary.Add does.
    ''' </summary>
    Public Overloads Function Add(oTable As mdFieldmap.TableMap.Entry) As Dictionary(Of String, clRecipient)
        Dim dctObjects As New Dictionary(Of String, clRecipient)
        MyBase.Add(oTable, dctObjects)
        Return dctObjects
    End Function

    ''' <summary>
    ''' Key and Owner stay Nothing when the query lacks those columns, which the row loop checks.
    ''' </summary>
    Private Class ColumnPair
        Public Key As DataColumn
        Public Owner As DataColumn
        Public NameCol As New List(Of DataColumn)
    End Class

    ''' <summary>
    ''' One selectable row of a table, identified by key, owner and table, with display text and a
    ''' check state.
    ''' </summary>
    Public Class clRecipient
        Inherits clCheckableNotifyRowIdentifier

        Public Sub New(strKey As String, strOwner As String, Table As mdFieldmap.TableMap.Entry, strName As String, Optional strZusatzbezeichnung1 As String = Nothing, Optional strZusatzbezeichnung2 As String = Nothing)
            MyBase.New(strKey, strOwner, Table)
            Bezeichnung = strName
            ' The initial check state comes from the database setting, not from the caller.
            Checked = Settings.DBProps.CampaignInitialRecipientChecked.Value
            Zusatzbezeichnung1 = strZusatzbezeichnung1
            Zusatzbezeichnung2 = strZusatzbezeichnung2
        End Sub

        Public ReadOnly Property Icon As Image
            Get
                Dim bmpItem As Image = Nothing
                ' Computed on every read; tables whose icon is set to "Default", or whose small
                ' image is missing from the store, fall back to a 16-pixel green dot.
                If TableMap(Table.TableID).Icon <> "Default" Then
                    bmpItem = IconStore.GetImageSmall(Table.TableID, clIconStore.enIconState.NormalIcon)
                End If
                If bmpItem Is Nothing Then bmpItem = IconStore.GetImage("dot_green", 16, clIconStore.enIconState.NormalIcon)
                Return bmpItem
            End Get
        End Property

        Public Property Bezeichnung As String
        Public Property Status As String
        Public Property Zusatzbezeichnung1 As String
        Public Property Zusatzbezeichnung2 As String
    End Class

    ''' <summary>
    ''' Adds event-related fields read from a row; its name and extra info default to Nothing.
    ''' </summary>
    Public Class clEventParticipant
        Inherits clRecipient

        Public Property Bemerkung As String
        Public Property VID As String
        Public Property VTyp As String
        Public Property VName As String
        Public Property VertreterGemeldet As String
        Public Property VertreterName As String
        Public Property DateMaxScan As String
        Public Property BevStimmen As Integer
        Public Property MgNr As String
        Public Property Interessent As String
        Public Property BeNr As String
        Public Property Veranstaltung As String
        Public Property Vertreter As String
        Public Property Person As String
        Public Property VertreterGem As String
        Public Property StatusGem As String
        Public Property ZusageAm As Date?
        Public Property AbsageAm As Date?
        Public Property VollmachtAm As Date?
        Public Property AnzahlTeilnehmer As Integer
        Public Property Wiederspruch As String
        Public Property KeineVertretung As String
        Public Property Stimmen As Integer
        Public Property StimmenRuhend As Integer
        Public Property Stimmzettel As String
        Public Property IstVertreter As Boolean
        Public Property Schreibschutz As Boolean

        Public Property BerStimmen As Integer

        Public Sub New(oRowData As clRowData, Optional strName As String = Nothing, Optional strZusatzbezeichnung1 As String = Nothing, Optional strZusatzbezeichnung2 As String = Nothing)
            ' The key, owner and table come from the row data, so the participant has the same
            ' identity as that row.
            MyBase.New(oRowData.Key, oRowData.Owner, oRowData.Table, strName, strZusatzbezeichnung1, strZusatzbezeichnung2)
            ' Each field is read with a default of Nothing, then converted by the typed accessor.
            Bemerkung = oRowData.FieldData("7D004", Nothing).ValueString 'Bemerkung
            VID = oRowData.FieldData("7D500", Nothing).ValueString 'VID
            VTyp = oRowData.FieldData("7D501", Nothing).ValueString 'VTyp
            VName = oRowData.FieldData("7D502", Nothing).ValueString 'VName
            VertreterGemeldet = oRowData.FieldData("7D800", Nothing).ValueString 'VertreterGemeldet
            VertreterName = oRowData.FieldData("7D504", Nothing).ValueString 'VertreterName
            DateMaxScan = oRowData.FieldData("7D505", Nothing).ValueString 'DateMaxScan
            BevStimmen = oRowData.FieldData("7D506", Nothing).ValueInteger 'BevStimmen
            MgNr = oRowData.FieldData("7D610", Nothing).ValueString 'MgNr
            Interessent = oRowData.FieldData("7D613", Nothing).ValueString 'Interessent
            BeNr = oRowData.FieldData("7D650", Nothing).ValueString 'BeNr
            Veranstaltung = oRowData.FieldData("7D67C", Nothing).ValueString 'Veranstaltung
            Vertreter = oRowData.FieldData("7D67D", Nothing).ValueString 'Vertreter
            Person = oRowData.FieldData("7D6B0", Nothing).ValueString 'Person
            VertreterGem = oRowData.FieldData("7D800", Nothing).ValueString 'VertreterGem
            StatusGem = oRowData.FieldData("7D801", Nothing).ValueString 'StatusGem
            ZusageAm = oRowData.FieldData("7D802", Nothing).ValueDate 'ZusageAm
            AbsageAm = oRowData.FieldData("7D803", Nothing).ValueDate 'AbsageAm
            VollmachtAm = oRowData.FieldData("7D804", Nothing).ValueDate 'VollmachtAm
            AnzahlTeilnehmer = oRowData.FieldData("7D805", Nothing).ValueInteger 'AnzahlTeilnehmer
            Wiederspruch = oRowData.FieldData("7D806", Nothing).ValueString 'Wiederspruch
            KeineVertretung = oRowData.FieldData("7D810", Nothing).ValueString 'KeineVertretung
            Stimmen = oRowData.FieldData("7D811", Nothing).ValueInteger 'Stimmen
            Stimmzettel = oRowData.FieldData("7D812", Nothing).ValueString 'Stimmzettel
            IstVertreter = oRowData.FieldData("7D813", Nothing).ValueBoolean 'IstVertreter
            Schreibschutz = oRowData.FieldData("7D906", Nothing).ValueBoolean 'Schreibschutz
            StimmenRuhend = oRowData.FieldData("7D814", Nothing).ValueInteger 'StimmenRuhend
            ' Counted votes depend on the member number. With MgNr "123" and no reported
            ' representative, Stimmen 5 gives 5. With no MgNr, BevStimmen 2 gives 2. With MgNr set
            ' and a representative reported, the result is 0.
            If Not String.IsNullOrEmpty(MgNr) AndAlso String.IsNullOrEmpty(VertreterGemeldet) Then
                BerStimmen = Stimmen
            ElseIf String.IsNullOrEmpty(MgNr) Then
                BerStimmen = BevStimmen
            Else
                BerStimmen = 0
            End If
        End Sub

    End Class

End Class
