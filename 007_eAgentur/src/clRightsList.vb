''' <summary>
''' Represents a list of rights assigned to certain users from the Right Management
''' Contains declaration of being owner of the right (out of inheritance) or being allowed
''' to do something, having mnemonic text and containing a explicit list of elements
''' </summary>
Public Class clRightsList
    Implements IDisposable
    ''' <summary>
    ''' Right entries of this list keyed by right name. Every clRight added here is also added to
    ''' PlainList, and the ShowAllRights setter and Clear remove from both, so the two collections
    ''' hold the same objects.
    ''' </summary>
    Private List As New Dictionary(Of String, clRight)
    ''' <summary>
    ''' Holds the same clRight objects as List, in insertion order. Update and
    ''' UpdateEffectiveRightsList bind it as the grid's DataSource, so whatever is added or removed
    ''' here shows up in the grid.
    ''' </summary>
    Private PlainList As New clBindingListView(Of clRight)

    'Manchmal werden Rechte an Fensterobjekten abgefragt, die aber anderen Rechtekategorien angehören sollen
    'die Liste enthält die Verknüpfung
    Dim LinkedRights As New Dictionary(Of String, String)
    ''' <summary>
    ''' Set by Update and UpdateEffectiveRightsList. While it is Nothing, CreateAvailableRightRecord
    ''' leases a pooled data block for each save. It is also handed to clRight.EditElements from the
    ''' grid click handler.
    ''' </summary>
    Dim moDataBlock As clDataBlock
    ''' <summary>
    ''' The acting user passed to ToggleValue and EditElements when the grid is edited. It starts as
    ''' the constructing user's ID and is replaced by whatever user the Update methods load.
    ''' </summary>
    Dim mstrUser As String
    ''' <summary>
    ''' Joins element type and description in the RS_Element column. For example "Menu§Open file"
    ''' splits into type "Menu" and description "Open file". AddRight writes the same layout back.
    ''' </summary>
    Private Const cstrAvailableRightsListSeparator As String = "§"

    ''' <summary>
    ''' Two setup steps run here: filling the LinkedRights redirect map, then loading the shared
    ''' AvailableRights catalogue from RS rows that have no username. A bad record is shown and
    ''' skipped. Any other failure is only logged, so the object is still built, possibly with an
    ''' incomplete catalogue.
    ''' </summary>
    Sub New(ByVal oUser As clUser)
        mstrUser = oUser.UserID
        'Note: Dieses Rechte-Mapping muss für alle Programmversionen einheitlich sein (deswegen keine Settings!)
        LinkedRights.Add("mnuFileCompany", "TabMainFirmen")
        ' These entries, like the one above, make GetBaseRight and _FindBaseRight answer for the
        ' right named on the right side when the key on the left is not itself in List.
        ' Dictionary.Add throws if a key is added twice.
        LinkedRights.Add("mnuFileProduct", "TabMainProdukte")
        LinkedRights.Add("mnuExtrasCustomizeFormDesigner", "TabMainCustomForm")
        LinkedRights.Add("mnuExtrasCustomizeLookupListen", "TabMainNachschlagslisten")
        LinkedRights.Add("DataShowHide2A", "DataShowHideCorporation")

        'zulässige Rechte aus der Datenbank laden
        Try
            ' The Using block returns the lease even when the query or the reading loop throws.
            Using oLease As clDataBlockPool.Lease = clDataBlockPool.Acquire("clRightsList.New")
                With oLease.DataBlock
                    ' Rows with a NULL or empty RS_Username form the catalogue of known rights,
                    ' independent of any user or group.
                    Using reader As IDataReader = .DataEngine.GetDataReaderFromQuery(
                            xtbl.RS.Table(oLease.DataBlock, False) & " WHERE RS_Username IS NULL OR  RS_Username=''")
                        If reader IsNot Nothing Then
                            While reader.Read
                                ' Pre-set so the error message at the catch still names something
                                ' if reading RS_ID itself fails.
                                Dim recID As String = "<unknown>"
                                Try
                                    recID = mdTypes.MakeText(reader.Item("RS_ID"))
                                    Dim recKey As String = mdTypes.MakeText(reader.Item("RS_Key"))
                                    Dim recElement As String = mdTypes.MakeText(reader.Item("RS_Element"))
                                    ' An empty element becomes the bare separator so Split yields
                                    ' two empty parts and recSplit(1) exists ("" → "§" → {"",
                                    ' ""}). Text without a separator gives a single part,
                                    ' recSplit(1) throws, and the record is reported by the catch
                                    ' below.
                                    If mdTools.IsEmpty(recElement) Then
                                        recElement = cstrAvailableRightsListSeparator
                                    End If
                                    Dim recSplit As String() = recElement.Split(cstrAvailableRightsListSeparator)
                                    Dim oBaseRight As New clRightsManagement.clBaseRight() With {
                                            .Name = recKey,
                                            .Desc = recSplit(1),
                                            .ElementType = recSplit(0)
                                    }
                                    ' AvailableRights is reached through the type name, so it is
                                    ' shared by every clRightsList. The first record for a key
                                    ' wins, and keys already present from an earlier construction
                                    ' are left alone.
                                    If Not clRightsManagement.AvailableRights.ContainsKey(recKey) Then
                                        clRightsManagement.AvailableRights.Add(recKey, oBaseRight)
                                    End If
                                Catch ex As Exception
                                    ' Shown per record, and the loop goes on with the next row.
                                    mdTools.ShowError(ex, _TF("Fehlerhafter RS-Default-Datensatz {0}", mdTypes.MakeText(recID)))
                                End Try
                            End While
                        Else
                            ' With no reader, the catalogue stays as it was and construction
                            ' continues.
                            mdLogger.LogError("clRightsList.New", "reading of existing rights failed (returned nothing)", Nothing)
                        End If
                    End Using
                End With
            End Using
        Catch ex As Exception
            ' Reaching here still leaves LinkedRights filled, because the mapping is built before
            ' the Try.
            mdLogger.LogException("Unexpected Exception in clRightsList.New", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a list of clRightElement to the list
    ''' </summary>
    ''' <param name="arrRights"></param>
    ''' <remarks></remarks>
    Public Sub AddRights(ByVal arrRights As IEnumerable(Of clRightElement))
        'Adminrecht zuerst hinzufügen (auch wenn es mehrere geben sollte...)
        AddRight(arrRights.OrderByDescending(Function(r As clRightElement) r.Level).FirstOrDefault(Function(r As clRightElement) r.Name = "RightAdmin"))
        'Poweruserrecht auch
        AddRight(arrRights.OrderByDescending(Function(r As clRightElement) r.Level).FirstOrDefault(Function(r As clRightElement) r.Name = "RightPoweruser"))
        'Rest dann ins Array
        arrRights.ToList.Where(Function(r As clRightElement) r.Name <> "RightPoweruser" AndAlso r.Name <> "RightAdmin").ToList.ForEach(
                Sub(r As clRightElement)
                    ' RightAdmin and RightPoweruser were added first, each as only its
                    ' highest-Level entry; lower-level duplicates of those two are dropped by this
                    ' filter. FirstOrDefault returns Nothing when one is absent, which AddRight
                    ' ignores. Because of this order, an AddFullAccess they trigger only rewrites
                    ' rights already in List at that moment; the rights added here afterwards keep
                    ' their own elements. arrRights is enumerated three times, so a lazy sequence
                    ' runs three times.
                    AddRight(r)
                End Sub)
    End Sub
    ''' <summary>
    ''' Adds a clRightElement to the list
    ''' </summary>
    ''' <param name="oRE"></param>
    ''' <remarks></remarks>
    Public Sub AddRight(ByVal oRE As clRightElement)
        ' Absent admin or power-user entries from AddRights arrive here as Nothing.
        If oRE Is Nothing Then
            Return
        End If

        ' The name overload finds or creates the clRight, and possibly a catalogue record. This
        ' guarantees List(oRE.Name) exists before AddFullAccess indexes it.
        AddRight(oRE.Name).AddRightElement(oRE)
        If oRE.Name = "RightAdmin" AndAlso oRE.Value = clRightsManagement.enRightsState.enAllow Then
            ' An allowed admin entry is always spread at level 99, whatever its own Level. The
            ' power-user entry below keeps its own Level.
            AddFullAccess("RightAdmin", 99, oRE.Username)
        End If
        If oRE.Name = "RightPoweruser" AndAlso oRE.Value = clRightsManagement.enRightsState.enAllow Then
            AddFullAccess("RightPoweruser", oRE.Level, oRE.Username)
        End If
    End Sub
    ''' <summary>
    ''' Adds a right to the list (creates a new clRight object or finds existing one)
    ''' </summary>
    ''' <param name="strName"></param>
    ''' <param name="strDesc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddRight(ByVal strName As String, Optional strDesc As String = "", Optional ByVal strElementType As String = "") As clRight
        Dim bGotBase As Boolean = False
        Dim oBseRight As clRightsManagement.clBaseRight = Nothing
        ' For a known catalogue entry, description and element type are only filled in when blank,
        ' never overwritten.
        If clRightsManagement.AvailableRights.TryGetValue(strName, oBseRight) Then
            If String.IsNullOrEmpty(oBseRight.Desc) Then oBseRight.Desc = strDesc
            If mdTools.IsNotEmpty(strElementType) AndAlso String.IsNullOrEmpty(oBseRight.ElementType) Then oBseRight.ElementType = strElementType
            bGotBase = True
        End If
        ' An unknown name is added to the shared catalogue and persisted at once. With element
        ' type "*" and a description D from GetFilterCondition, the stored element text is "*§D",
        ' which the constructor would split back into the same two parts.
        If Not bGotBase Then
            oBseRight = New clRightsManagement.clBaseRight() With {
                    .Name = strName,
                    .Desc = strDesc,
                    .ElementType = strElementType
                    }
            clRightsManagement.AvailableRights.Add(strName, oBseRight)
            CreateAvailableRightRecord(strName, strElementType & cstrAvailableRightsListSeparator & strDesc)

        End If
        Dim oRight As clRight = Nothing
        ' The first request for a name in this list creates one clRight bound to the catalogue
        ' entry and appends it to both collections. Later requests return that same instance, so
        ' elements accumulate on it.
        If Not List.TryGetValue(strName, oRight) Then
            oRight = New clRight With {.Base = oBseRight}
            List.Add(strName, oRight)
            PlainList.Add(oRight)
        Else
            List.Item(strName) = oRight
        End If
        Return oRight
    End Function
    ''' <summary>
    ''' strElementAndDescription is the already-joined "type§description" text written into the new
    ''' RS row.
    ''' </summary>
    Private Sub CreateAvailableRightRecord(ByVal strName As String, strElementAndDescription As Object)

        Try
            ' The row is marked enPreparedForAdding and given an auto-counter key just before
            ' Save, in that order.
            Dim oRow As New clRowData(xtbl.RS.Table)
            With oRow
                .SetFieldData("99698", Nothing)
                .SetFieldData("99800", strName)
                .SetFieldData("99801", -1)
                .SetFieldData("99999", xtbl.RS.Table.DefaultOwner)
                .SetFieldData("99802", strElementAndDescription)
                .Status = clRowData.enRowStatus.enPreparedForAdding
            End With
            ' Uses the data block supplied by the Update methods when present; otherwise a pooled
            ' block is leased only for this one save.
            If moDataBlock Is Nothing Then
                Using oLease As clDataBlockPool.Lease = clDataBlockPool.Acquire("clRightsList.AddRight")
                    oRow.SetAutoCounterKey(xtbl.RS.Table, oLease.DataBlock)
                    oRow.Save(oLease.DataBlock)
                End Using
            Else
                oRow.SetAutoCounterKey(xtbl.RS.Table, moDataBlock)
                oRow.Save(moDataBlock)
            End If
        Catch ex As Exception
            ' Only logged, so the in-memory catalogue entry made by AddRight stays even when the
            ' database write fails.
            mdLogger.LogException("clRightsList.CreateAvailableRightRecord failed", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds rights from the RS-table to fill the list
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="oUser">to find out the level to filter the rights</param>
    ''' <remarks></remarks>
    Public Sub QueryRights(ByVal DataBlock As clDataBlock, ByVal oUser As clUser)
        'Zuerst Standardrechte holen
        Dim List As List(Of clRightElement) = clRightsList.QueryRightsList(DataBlock, New String() {"Default"}, 1)
        'Dann Rechte der Benutzergruppen
        List.AddRange(clRightsList.QueryRightsList(DataBlock, oUser.GroupsExternal, 2))
        ' The four sources are tagged Level 1 (Default), 2 (external groups), 3 (internal groups)
        ' and 4 (the user's own logon ID). The Level travels in each clRightElement into
        ' AddRights, whose admin and power-user selection uses it.
        List.AddRange(clRightsList.QueryRightsList(DataBlock, oUser.GroupsInternal, 3))
        'Und zum Schluss die Rechte dieses Benutzers
        List.AddRange(clRightsList.QueryRightsList(DataBlock, New String() {oUser.LogonUserID}, 4))
        'Und jetzt in die Liste eintragen
        AddRights(List)
        ' Runs after AddRights so the DataShowHideCorporation elements are already in List when
        ' they are expanded to products.
        FixSpecialRights(DataBlock)
    End Sub
    ''' <summary>
    ''' Fetches a list of rights for a list of users from the underlaying database
    ''' Sorts them by level
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="arrUsers"></param>
    ''' <param name="nLevel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function QueryRightsList(ByVal DataBlock As clDataBlock, ByVal arrUsers As IEnumerable(Of String), ByVal nLevel As Integer) As List(Of clRightElement)
        ' The query object is built before the guards below, but nothing is sent for a Nothing or
        ' empty user list, which returns an empty list.
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
        If arrUsers Is Nothing Then Return New List(Of clRightElement)
        If Not arrUsers.Any Then Return New List(Of clRightElement)

        'SQL-Statement zusammensetzen
        Dim oList As New List(Of String)
        ' Each name is matched both plain and with the SystemChar prefix. Users {"Default"} with
        ' SystemChar "A" give {"Default", "A:Default"}.
        For Each strUser As String In arrUsers
            'User selbst
            oList.Add(strUser)
            'User mit Programmkennzeichen
            oList.Add(Settings.DBProps.SystemChar.Value & ":" & strUser)
        Next
        oSQL.From.Table = xtbl.RS.Table
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("99698", oList.ToArray))
        ' Only for the group levels: a left join to the US table, a condition that field "98800"
        ' equals "group", and a descending sort on "98807" that is placed ahead of the general
        ' sort below.
        If nLevel = 2 OrElse nLevel = 3 Then
            oSQL.Sort.Add("98807", False)
            oSQL.From.AddTable(xtbl.US.Table, JOIN_TYPE.LEFT_JOIN)
            oSQL.Where.AddSimplePart("98800", "group")
        End If
        ' Ascending sort on "99000". For the group levels it is secondary to the "98807" sort.
        oSQL.Sort.Add("99000")
        Dim List = oSQL.GetRowDataList(DataBlock).Select(
            Function(rd As clRowData) As clRightElement
                ' Every row becomes a clRightElement stamped with the caller's level.
                Return New clRightElement(DataBlock, rd) With {.Level = nLevel}
            End Function).ToList

        ' When at least one row has a prefixed Username, only prefixed rows are kept. Rows
        ' "Default" and "A:Default" leave only "A:Default"; rows that are all plain are kept as
        ' they are. This is decided across all users of the call, not per user.
        If List.Where(Function(x As clRightElement) Not x.Username.Contains(":")).Count < List.Count Then
            List = List.Where(Function(x) x.Username.Contains(":")).ToList
        End If
        Return List
    End Function
    ''' <summary>
    ''' Turns each corporation element of DataShowHideCorporation into product elements on
    ''' DataShowHideProduct, and forces fnBackup to Deny unless it is already allowed.
    ''' </summary>
    Public Sub FixSpecialRights(ByVal DataBlock As clDataBlock)
        'DataShowHideProduct "Set implizieren zur Auflistung wenn DataShowHideCorporation auf != Default gesetzt ist

        If List.ContainsKey("DataShowHideCorporation") Then
            ' Each element of this right is used as a corporation ID and loaded through
            ' clCorporation.
            Dim corporations As clRight = List("DataShowHideCorporation")
            For Each strCorporationID In corporations.Elements
                Dim c As New clCorporation(DataBlock, strCorporationID)
                ' AddRight by name may also create a catalogue record when DataShowHideProduct is
                ' unknown.
                If Not List.ContainsKey("DataShowHideProduct") Then
                    'Neu anlegen, wenn nicht vorhanden
                    AddRight("DataShowHideProduct")
                End If
                ' Each product of the corporation becomes an element copying the corporation
                ' right's MaxLevel and Value, so a Deny on corporations becomes a Deny on their
                ' products.
                c.GetProducts.ForEach(Sub(e As String)
                                          List.Item("DataShowHideProduct").AddRightElement(New clRightElement() With {.Name = "DataShowHideProduct",
                                                                                                                      .Level = corporations.MaxLevel,
                                                                                                                      .Value = corporations.Value,
                                                                                                                      .Element = e})
                                      End Sub)
            Next
        End If

        'fnBackup-Recht standardmäßig verneinen
        If Not (List.ContainsKey("fnBackup") AndAlso List("fnBackup").Value = clRightsManagement.enRightsState.enAllow) Then
            ' Added when fnBackup is missing or its value is anything other than Allow.
            AddRight(New clRightElement() With {.Name = "fnBackup", .Value = clRightsManagement.enRightsState.enDeny})
        End If
    End Sub
    ''' <summary>
    ''' Where and Select are deferred, so the result reads List when it is enumerated, not when this
    ''' method returns.
    ''' </summary>
    Friend Function GetAllowedRights() As IEnumerable(Of String)
        Return List.Where(Function(r As KeyValuePair(Of String, clRight)) r.Value.Value = clRightsManagement.enRightsState.enAllow).Select(
            Function(r As KeyValuePair(Of String, clRight)) r.Key)
    End Function
    ''' <summary>
    ''' The copy is a new dictionary, so adding or removing keys does not affect List; the clRight
    ''' objects inside are the same instances.
    ''' </summary>
    Public Function GetRightsList() As Dictionary(Of String, clRight)
        Return New Dictionary(Of String, clRight)(List)
    End Function
    ''' <summary>
    ''' Needs List(strRight) to exist, which AddRight(clRightElement) ensures before calling here.
    ''' </summary>
    Sub AddFullAccess(ByVal strRight As String, ByVal nLevel As Integer, ByVal strUser As String)
        List(strRight).AddRightElement(clRightsManagement.enRightsState.enAllow, nLevel, strUser)

        'Alle Zugriffe löschen (Default erben, oder jeder nur für seine Objekte)
        For Each r As clRight In List.Values
            ' For RightAdmin every right, itself included, is cleared and given a single Allow
            ' element. For RightPoweruser, RightAdmin is skipped and only rights whose value is
            ' not Default are rewritten. For example, a power user at Level 3 turns a Deny right
            ' into Allow at Level 3 but leaves a Default right untouched. The element added just
            ' above is also cleared and re-added in the loop.
            If strRight = "RightAdmin" OrElse r.Name <> "RightAdmin" Then
                If strRight = "RightAdmin" OrElse r.Value <> clRightsManagement.enRightsState.enDefault Then
                    r.Elements.Clear()
                    r.AddRightElement(clRightsManagement.enRightsState.enAllow, nLevel, strUser)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Liefert die in der Liste stehende "Beschreibung" der Base-Right oder null
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns></returns>
    Public Function GetBaseRight(ByVal strKey As String, Optional ByVal strDesc As String = "", Optional ByVal DefaultRight As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enDefault, Optional strElementType As String = Nothing) As clRight
        ' Three paths: an existing entry (topping up its description and element type), a
        ' LinkedRights redirect, or a new entry seeded with one element. Rights created by the
        ' last path become visible in the grid through PlainList.
        Dim oRight As clRight = Nothing

        'In der Liste suchen
        If List.ContainsKey(strKey) Then
            'Objekt suchen
            oRight = List.Item(strKey)
            'Desc übernehmen, falls bis jetzt keine Desc
            If String.IsNullOrEmpty(oRight.Base.Desc) OrElse oRight.Base.Desc = strKey Then oRight.Base.Desc = strDesc
            ' The element type is only filled in when the stored one is blank.
            If mdTools.IsNotEmpty(strElementType) AndAlso String.IsNullOrEmpty(oRight.Base.ElementType) Then oRight.Base.ElementType = strElementType
            Return oRight
        End If

        If LinkedRights.ContainsKey(strKey) Then
            ' Only strDesc is passed on, so a target created by this call gets the enDefault seed
            ' and no element type, whatever this caller asked for.
            Return GetBaseRight(LinkedRights(strKey), strDesc)
        End If

        ' AddRight may also persist a catalogue record. The seed element carries DefaultRight at
        ' level 50 for user "Auto".
        oRight = AddRight(strKey, strDesc, strElementType)
        'Grundlage schaffen
        oRight.AddRightElement(DefaultRight, 50, "Auto")
        Return oRight
    End Function
    ''' <summary>
    ''' Same as getbaseright, but return null if there is no such baseright
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns></returns>
    Friend Function _FindBaseRight(ByVal strKey As String) As clRight
        ' Same lookup as GetBaseRight, including the LinkedRights redirect, but it creates
        ' nothing, changes no description and returns Nothing for unknown keys.
        Dim oRight As clRight = Nothing

        'In der Liste suchen
        If List.ContainsKey(strKey) Then
            'Objekt suchen
            oRight = List.Item(strKey)
        ElseIf LinkedRights.ContainsKey(strKey) Then
            Return _FindBaseRight(LinkedRights(strKey))
        Else
            oRight = Nothing
        End If

        Return oRight
    End Function
    ''' <summary>
    ''' Liefert die haben/dürfen Info der Base-Right oder null
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns></returns>
    Public Function GetRight(ByVal strKey As String, Optional ByVal strDesc As String = "", Optional ByVal DefaultRight As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enDefault) As clRightsManagement.enRightsState
        ' GetBaseRight runs first, so an unknown key is registered even when the admin shortcut
        ' decides the result.
        Dim baseRight As clRightsManagement.enRightsState = GetBaseRight(strKey, strDesc, DefaultRight).Value
        ' Resolution order: admin gets Allow; otherwise an explicit state is returned as stored;
        ' otherwise a power user gets Allow and everyone else gets DefaultRight.
        If IsAdmin() Then
            Return clRightsManagement.enRightsState.enAllow
        ElseIf baseRight = clRightsManagement.enRightsState.enDefault Then
            If IsPowerUser() Then Return clRightsManagement.enRightsState.enAllow Else Return DefaultRight
        Else
            Return baseRight
        End If
    End Function

    Public Function GetRightForElement(ByVal strKey As String, ByVal strElement As String) As clRightsManagement.enRightsState
        Dim base As clRight = GetBaseRight(strKey)
        Dim value As clRightsManagement.enRightsState = GetRight(strKey)
        ' With no element given, or a right without elements, the plain value from GetRight is the
        ' answer.
        If String.IsNullOrEmpty(strElement) OrElse base.Elements.Count = 0 Then
            Return value
        End If
        Select Case value
            ' With a Default value the elements act as an exclusion list: element "8" with
            ' elements {"7", "8"} gives Deny, and "9" gives Allow.
            Case clRightsManagement.enRightsState.enDefault
                If base.Elements.Contains(strElement) Then
                    Return clRightsManagement.enRightsState.enDeny
                Else
                    Return clRightsManagement.enRightsState.enAllow
                End If
            ' With Allow the elements act as an inclusion list: only listed elements are allowed
            ' and others are denied.
            Case clRightsManagement.enRightsState.enAllow
                If base.Elements.Contains(strElement) Then
                    Return clRightsManagement.enRightsState.enAllow
                Else
                    Return clRightsManagement.enRightsState.enDeny
                End If
            Case Else
                'Dennies einfach so durchreichen
                Return clRightsManagement.enRightsState.enDeny
        End Select
    End Function
    ''' <summary>
    ''' Calling GetBaseRight means the first check creates a Default RightAdmin entry, and possibly
    ''' its catalogue record, when none exists. IsPowerUser does the same for RightPoweruser.
    ''' </summary>
    Public Function IsAdmin() As Boolean
        Return (GetBaseRight("RightAdmin").Value = clRightsManagement.enRightsState.enAllow)
    End Function
    Public Function IsPowerUser() As Boolean
        Return (GetBaseRight("RightPoweruser").Value = clRightsManagement.enRightsState.enAllow)
    End Function
    ''' <summary>
    ''' Returns rows of (unused, name, description) sorted ascending by description with an exchange
    ''' sort. Column 0 is never filled. An empty List gives a zero-row array, and CStr turns a
    ''' Nothing description into "".
    ''' </summary>
    Function GetRightsListForCombo() As Object(,)
        Dim arrRights(List.Count - 1, 2) As Object
        Dim i As Integer, br As clRight
        i = 0
        For Each br In List.Values
            arrRights(i, 1) = br.Base.Name
            arrRights(i, 2) = br.Base.Desc
            i = i + 1
        Next
        For i = 0 To arrRights.GetUpperBound(0)
            For j As Integer = i + 1 To arrRights.GetUpperBound(0)
                If CStr(arrRights(i, 2)) > CStr(arrRights(j, 2)) Then
                    Dim tempo As Object
                    tempo = arrRights(j, 2)
                    arrRights(j, 2) = arrRights(i, 2)
                    arrRights(i, 2) = tempo
                    tempo = arrRights(j, 1)
                    arrRights(j, 1) = arrRights(i, 1)
                    arrRights(i, 1) = tempo
                End If

            Next
        Next

        Return arrRights
    End Function
    ''' <summary>
    ''' Keys starting with "mnuTab" lose "mnu", so "mnuTabX" looks up "TabX". The description falls
    ''' back to the key through Coalesce and has "&amp;" accelerator markers removed.
    ''' </summary>
    Friend Sub SetRight(ByVal oAction As clAction)
        Dim strKey As String = oAction.Key
        If strKey.StartsWith("mnuTab") Then strKey = strKey.Substring(3)
        oAction.Right = GetBaseRight(strKey, Coalesce(oAction.Description, strKey).Replace("&", ""))
    End Sub
    ''' <summary>
    ''' A box without a name gets no rights set.
    ''' </summary>
    Friend Sub SetRight(ByVal CustomFormName As String, ByVal oBox As ucCustomFormGroupBox)
        If mdTools.IsEmpty(oBox.Name) Then Exit Sub
        ' Each named box gets three rights, all defaulting to Allow. For form F and box B the keys
        ' are "CtrlF.B" for viewing, "CtrlF.B.edit" for editing and "CtrlF.B.addnew" for creating.
        oBox.RightsStateView = GetRight("Ctrl" & CustomFormName & "." & oBox.Name, "Control/" & CustomFormName & "/" & oBox.Name & "/Anzeige", clRightsManagement.enRightsState.enAllow)
        oBox.RightsStateEdit = GetRight("Ctrl" & CustomFormName & "." & oBox.Name & ".edit", "Control/" & CustomFormName & "/" & oBox.Name & "/Bearbeitung", clRightsManagement.enRightsState.enAllow)
        oBox.RightsStateCreate = GetRight("Ctrl" & CustomFormName & "." & oBox.Name & ".addnew", "Control/" & CustomFormName & "/" & oBox.Name & "/Neu", clRightsManagement.enRightsState.enAllow)
    End Sub
    ''' <summary>
    ''' Builds a filter expression for a table from two rights: a table-specific data right and a
    ''' generic "DataHide&lt;table ID&gt;" right. Returns Nothing for an unknown table, for an
    ''' admin, or when neither right restricts anything.
    ''' </summary>
    Public Function GetFilterCondition(ByVal strTableID As String) As String
        Dim br As clRight = Nothing
        If String.IsNullOrEmpty(strTableID) OrElse Not mdGlobals.TableMap.ContainsKey(strTableID) Then
            Return Nothing
        End If


        ' The table-to-right lookup runs before the admin check, so these rights are registered
        ' even for admins. Tables not listed leave br Nothing, and only the DataHide part can then
        ' apply.
        Dim basicCondition As String
        Select Case strTableID
            Case "21", "20", "80", "60", "7C"
                br = GetBaseRight("DataShowHideProduct")
            Case "2A"
                br = GetBaseRight("DataShowHideCorporation")
            Case "10"
                br = GetBaseRight("DataHideCustomers")
            Case "50"
                br = GetBaseRight("DataHideCarers")
            Case "97", "90"
                br = GetBaseRight("DataShowHideReportGroups")
            Case "23"
                br = GetBaseRight("DataShowHideCompany")
            Case "H0"
                br = GetBaseRight("DataShowHideMandator")
        End Select

        If IsAdmin() Then
            Return Nothing
        End If

        basicCondition = Nothing
        If br IsNot Nothing AndAlso mdTools.IsOneOf(br.Value, clRightsManagement.enRightsState.enAllow, clRightsManagement.enRightsState.enDeny) Then
            ' Allow or Deny without any element: Allow returns "" (no restriction) and Deny
            ' returns the table ID followed by "999,null". Both skip the DataHide part.
            If br.Elements.Count = 0 Then
                mdTracer.TraceWarn(String.Format("Das Rechtesystem ist möglicherweise falsch konfiguriert. Der Rechteeintrag für ""{0}"" enthält kein Element für {1}", br.Base.Desc, br.Value.ToString))
                If br.Value = clRightsManagement.enRightsState.enAllow Then
                    Return ""
                Else
                    Return strTableID & "999,null"
                End If
            Else
                ' Some tables put a fixed prefix before the element list. Table "21" with Deny and
                ' elements {"5", "8"} gives "21000,!5,8"; table "20" with Allow {"5"} gives
                ' "20999,NULL|20999,5".
                Dim begin As String = Nothing
                Select Case strTableID
                    Case "21"
                        'Spezialfall, Produkt, produktbasierende Tabellen müssen das als erstes Kriterium haben
                        begin = "21000,"
                    Case "2A"
                        begin = "2A000,"
                    Case "20"
                        begin = "20999,NULL|20999,"
                    Case "80"
                        begin = "80999,NULL|80999,"
                    Case "97"
                        begin = "97000,"
                    Case "90"
                        begin = "90697,NULL|90697,"
                    Case "23"
                        begin = "23000,"
                    Case "7C"
                        begin = "7C621,NULL|7C621,"
                    Case "H0"
                        begin = "H0000,"
                End Select
                If mdTools.IsNotEmpty(begin) Then
                    basicCondition = begin & mdToolsPrivate.IIf(br.Value = clRightsManagement.enRightsState.enDeny, "!") & String.Join(",", br.Elements.ToArray)
                Else
                    ' Tables without a prefix, such as "60", get a bracketed alternative list:
                    ' Deny with {"5", "8"} gives "!(5|8)".
                    basicCondition = mdToolsPrivate.IIf(br.Value = clRightsManagement.enRightsState.enDeny, "!") & "(" & String.Join("|", br.Elements.ToArray) & ")"
                End If
            End If
        End If
        'Weitere Datenhiding-Säze ermitteln
        br = GetBaseRight("DataHide" & strTableID, "Daten/nur bestimmte " & TableMap(strTableID).FriendlyName & "(" & strTableID & ") erlauben/verbieten (Filterbedingung nötig)", , "*")
        Dim datahidecondition As String = Nothing
        ' This part only applies when the DataHide right is Allow or Deny and has at least one
        ' element.
        If br IsNot Nothing AndAlso mdTools.IsOneOf(br.Value, clRightsManagement.enRightsState.enAllow, clRightsManagement.enRightsState.enDeny) AndAlso br.Elements.Count > 0 Then
            datahidecondition = mdToolsPrivate.IIf(br.Value = clRightsManagement.enRightsState.enDeny, "!") & "(" & String.Join("|", br.Elements.ToArray) & ")"
        End If

        ' Each non-empty part is wrapped in brackets, and both together are joined with "+". For
        ' example basic "21000,5" and DataHide "(x)" give "(21000,5)+((x))".
        If basicCondition Is Nothing Then
            Return If(mdTools.IsEmpty(datahidecondition), datahidecondition, $"({datahidecondition})")
        ElseIf datahidecondition Is Nothing Then
            Return If(mdTools.IsEmpty(basicCondition), basicCondition, $"({basicCondition})")
        Else
            Return $"({basicCondition})+({datahidecondition})"
        End If

    End Function
    ''' <summary>
    ''' Raised after a grid click changes a right, whether by toggle or by the element editor.
    ''' </summary>
    Public Event ListChanged()

    ''' <summary>
    ''' WithEvents connects CellOnClick for whichever grid the Update methods assign.
    ''' </summary>
    Private WithEvents moDataGridView As ucDataGridView
    Private mbShowAllRights As Boolean = False
    ''' <summary>
    ''' Loads only the RS rows stored directly under strUser (no groups, no Default) into an
    ''' editable grid, after clearing the list.
    ''' </summary>
    Public Sub Update(ByVal oDataBlock As clDataBlock, ByVal oDataGrid As ucDataGridView, ByVal strUser As String)
        moDataBlock = oDataBlock
        moDataGridView = oDataGrid
        mstrUser = strUser
        Clear()
        ' When ShowAllRights was True, forcing it False and then restoring it makes the setter
        ' append every remaining catalogue right after the user's own rows, so the user's rows
        ' come first in PlainList.
        Dim bak_ShowAllRights As Boolean = ShowAllRights

        'Zuerst die Rechte für diesen User aufzählen lassen (damit die Anzeigen nicht durcheinanderkommt)
        ShowAllRights = False
        AddRights(QueryRightsList(oDataBlock, New String() {strUser}, 1))
        ShowAllRights = bak_ShowAllRights
        ' Clicks toggle or edit immediately. The Level and LevelUser columns are hidden in this
        ' editing view only.
        moDataGridView.EditMode = DataGridViewEditMode.EditOnEnter
        moDataGridView.DataSource = PlainList
        moDataGridView.Columns("Level").Visible = False
        moDataGridView.Columns("LevelUser").Visible = False
    End Sub
    ''' <summary>
    ''' Shows the combined result of Default, group and user rights for strUsername in a read-only
    ''' grid. Does nothing for an empty name.
    ''' </summary>
    Public Sub UpdateEffectiveRightsList(ByVal oDataBlock As clDataBlock, ByVal oDataGrid As ucDataGridView, ByVal strUsername As String)
        If String.IsNullOrEmpty(strUsername) Then
            Exit Sub
        End If
        moDataBlock = oDataBlock
        moDataGridView = oDataGrid
        mstrUser = strUsername
        Clear()
        Dim bak_ShowAllRights As Boolean = ShowAllRights

        'Zuerst die Rechte für diesen User aufzählen lassen (damit die Anzeigen nicht durcheinanderkommt)
        ShowAllRights = False
        ' Resolves the user through clUserLocal, so the group lists used by QueryRights belong to
        ' strUsername, not the logged-on user.
        QueryRights(oDataBlock, New clUserLocal(oDataBlock, strUsername))
        ShowAllRights = bak_ShowAllRights
        moDataGridView.EditMode = DataGridViewEditMode.EditProgrammatically
        moDataGridView.DataSource = PlainList
        ' This Tag makes CellOnClick ignore clicks, keeping this view read-only.
        moDataGridView.Tag = "EffectiveRightsList"
        For Each col As DataGridViewColumn In moDataGridView.Columns
            col.ReadOnly = True
        Next
    End Sub
    Public Property ShowAllRights As Boolean
        Get
            Return mbShowAllRights
        End Get
        Set(value As Boolean)
            ' Assigning the current value is a no-op. Update relies on this when it restores the
            ' saved value.
            If mbShowAllRights = value Then
                Exit Property
            End If
            If value Then
                'Alle aus der Available Liste einblenden (in die Liste aufnehmen)
                For Each kvp As KeyValuePair(Of String, clRightsManagement.clBaseRight) In clRightsManagement.AvailableRights
                    ' Each catalogue right not yet listed gets a placeholder entry built from its
                    ' base right. AddRight then finds the name in the catalogue, so the catalogue
                    ' is not changed while it is being enumerated.
                    If Not List.ContainsKey(kvp.Key) Then
                        AddRight(New clRightElement(kvp.Value))
                    End If
                Next
            Else
                'Alle Einträge aus der Liste aktuell nicht enthaltene Einträge löschen
                PlainList.Where(Function(br) br.Value = clRightsManagement.enRightsState.enDefault AndAlso br.Elements.Count = 0 AndAlso Not br.Dirty).ToList.ForEach(
                    Sub(br)
                        ' Only entries that are Default, have no elements and are not Dirty are
                        ' removed, from both collections. ToList is taken first, so PlainList is
                        ' not changed while the Where is being enumerated.
                        PlainList.Remove(br)
                        List.Remove(br.Name)
                    End Sub)
            End If
            mbShowAllRights = value
        End Set
    End Property

    ''' <summary>
    ''' Skipped for the effective-rights view and when the user lacks the save right checked with
    ''' "99". Value columns toggle the state; any other column opens the element editor, and
    ''' ListChanged is raised only when the editor reports a change.
    ''' </summary>
    Private Sub moDataGridView_CellOnClick(ByVal sender As eAgentur.ucDataGridView, ByVal oCol As System.Windows.Forms.DataGridViewColumn, ByVal oRow As System.Windows.Forms.DataGridViewRow, ByVal oCell As System.Windows.Forms.DataGridViewCell) Handles moDataGridView.CellOnClick
        If mdTypes.MakeText(sender.Tag) = "EffectiveRightsList" Then
            Exit Sub
        End If
        If Not mdGlobals.RightsManager.CheckRightSaveAllow("99") Then
            Exit Sub
        End If
        If oCol.Name.StartsWith("Value") Then
            With CType(oRow.DataBoundItem, clRight)
                .ToggleValue(mstrUser)
                RaiseEvent ListChanged()
            End With
        Else
            With CType(oRow.DataBoundItem, clRight)
                If .EditElements(moDataBlock, moDataGridView.FindForm, mstrUser) Then
                    RaiseEvent ListChanged()
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Requires moDataGridView to have been set by one of the Update methods, because it is used to
    ''' find the hosting form.
    ''' </summary>
    Public Sub Save(ByVal DataBlock As clDataBlock)
        If Not mdGlobals.RightsManager.CheckRightSaveAllow("99") Then
            mdTools.ShowError(_T("Speichern der Rechte ist nicht erlaubt."))
            Exit Sub
        End If

        Dim oRowsSave As New clRowObjectsBulk


        For Each br As clRight In List.Values
            ' Only Dirty rights add their rows to the bulk, which is saved once after the loop.
            If br.Dirty Then br.Save(oRowsSave)
            'Rückmeldung aufs Hauptfenster
            'Note: das sollte eigentlich nicht hier drin stehen, aber ich habe keine gute Idee wie man sonst das hier machen sollte ohne die Klassen extern rumreichen zu müssen.
            Dim MDIForm As Form = moDataGridView.FindForm
            If MDIForm IsNot Nothing AndAlso MDIForm.ParentForm IsNot Nothing AndAlso TypeOf MDIForm.ParentForm Is eAgentur.frmFrameProzesse Then
                ' Sets RightsChanged on a parent frame of type frmFrameProzesse so the main window
                ' learns that rights were edited.
                CType(MDIForm.ParentForm, frmFrameProzesse).RightsChanged = True
            End If
        Next

        oRowsSave.Save(DataBlock)
    End Sub
    ''' <summary>
    ''' Empties only this list; the shared AvailableRights catalogue and LinkedRights are kept.
    ''' </summary>
    Public Sub Clear()
        List.Clear()
        PlainList.Clear()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clearing the WithEvents field also detaches the CellOnClick handler from the
                ' grid.
                moDataGridView = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode hinzu.
        Dispose(True)
        ' No finalizer runs cleanup here, so suppressing finalization only skips the finalizer
        ' queue.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
