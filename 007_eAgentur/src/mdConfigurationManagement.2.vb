' Answers which configuration tables exist and how they relate: main tables mapped to their sub
' tables for elements, the DalmeRia elements and rowsets, plus the table a configuration file path
' belongs to. The DalmeRia and rowset maps are filled lazily on first read, under a lock on the
' backing collection, so callers should go through the properties rather than the fields. The ID
' lists and rowset tests all derive from these maps. They turn table IDs into entries through
' mdGlobals.TableMap and compare entries by their TableID strings.
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports eAgentur.Fächer
Imports eAgentur.Fächer.fSelectOption
Imports eAgentur.mdTools

Partial Public Module mdConfigurationManagement

#Region "Tables - Main configuration mapping between mimevel file type and main table and rowsets"




#End Region


#Region "Public methods"

    ''' <summary>
    ''' Builds the map under its own lock only while the backing dictionary is empty; a Nothing
    ''' value means the main table has no sub tables. Because the guard is Count = 0, a read that
    ''' adds nothing leaves the dictionary empty, and the build runs again on the next read. That
    ''' happens when "Q2" is missing or when no group passes its checks.
    ''' </summary>
    Friend ReadOnly Property DalmeRiaElementConfigTables As Dictionary(Of TableMap.Entry, TableMap.Entry())
        Get
            SyncLock mColdalmeRiaConfigTables
                If mColdalmeRiaConfigTables.Count = 0 Then
                    ' Without "Q2" the empty dictionary is returned at once, whatever the software
                    ' setting.
                    If Not mdGlobals.TableMap.ContainsKey("Q2") Then
                        Return mColdalmeRiaConfigTables
                    End If
                    ' For enIxbeRen a group is added only if all of its table IDs are in TableMap
                    ' and all of its tables have the config hash column, so a group is never
                    ' registered partly.
                    If mdGlobals.Software = enSoftware.enIxbeRen Then
                        If mdGlobals.TableMap.ContainsKey("Q2") AndAlso xtbl.MT.Table.ContainsConfigHashColumn AndAlso mdGlobals.TableMap.ContainsKey("Q1") AndAlso xtbl.MA.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.MT.Table, New TableMap.Entry() {xtbl.MA.Table})
                        End If
                        If mdGlobals.TableMap.ContainsKey("P0") AndAlso xtbl.PL.Table.ContainsConfigHashColumn AndAlso mdGlobals.TableMap.ContainsKey("P2") AndAlso xtbl.PN.Table.ContainsConfigHashColumn AndAlso mdGlobals.TableMap.ContainsKey("P1") AndAlso xtbl.PP.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.PL.Table, New TableMap.Entry() {xtbl.PN.Table, xtbl.PP.Table})
                        End If
                        If mdGlobals.TableMap.ContainsKey("R2") AndAlso xtbl.RK.Table.ContainsConfigHashColumn AndAlso mdGlobals.TableMap.ContainsKey("R0") AndAlso xtbl.RB.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.RK.Table, New TableMap.Entry() {xtbl.RB.Table})
                        End If
                        If mdGlobals.TableMap.ContainsKey("R3") AndAlso xtbl.RN.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.RN.Table, Nothing)
                        End If
                        If mdGlobals.TableMap.ContainsKey("R4") AndAlso xtbl.RW.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.RW.Table, Nothing)
                        End If
                        If mdGlobals.TableMap.ContainsKey("P3") AndAlso xtbl.PH.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.PH.Table, Nothing)
                        End If
                        If mdGlobals.TableMap.ContainsKey("S2") AndAlso xtbl.RP.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.RP.Table, Nothing)
                        End If
                        If mdGlobals.TableMap.ContainsKey("H0") AndAlso xtbl.MO.Table.ContainsConfigHashColumn AndAlso mdGlobals.TableMap.ContainsKey("B0") AndAlso xtbl.AD.Table.ContainsConfigHashColumn AndAlso mdGlobals.TableMap.ContainsKey("H1") AndAlso xtbl.MU.Table.ContainsConfigHashColumn Then
                            mColdalmeRiaConfigTables.Add(xtbl.MO.Table, New TableMap.Entry() {xtbl.AD.Table, xtbl.MU.Table})
                        End If
                    Else
                        ' For other software all eight groups are added without consulting
                        ' TableMap or the hash column.
                        mColdalmeRiaConfigTables.Add(xtbl.MT.Table, New TableMap.Entry() {xtbl.MA.Table})
                        mColdalmeRiaConfigTables.Add(xtbl.PL.Table, New TableMap.Entry() {xtbl.PN.Table, xtbl.PP.Table})
                        mColdalmeRiaConfigTables.Add(xtbl.RK.Table, New TableMap.Entry() {xtbl.RB.Table})
                        mColdalmeRiaConfigTables.Add(xtbl.RN.Table, Nothing)
                        mColdalmeRiaConfigTables.Add(xtbl.RW.Table, Nothing)
                        mColdalmeRiaConfigTables.Add(xtbl.PH.Table, Nothing)
                        mColdalmeRiaConfigTables.Add(xtbl.RP.Table, Nothing)
                        mColdalmeRiaConfigTables.Add(xtbl.MO.Table, New TableMap.Entry() {xtbl.AD.Table, xtbl.MU.Table})
                    End If
                End If
            End SyncLock
            Return mColdalmeRiaConfigTables
        End Get
    End Property

    Public ReadOnly Property AllConfigTableIDs As List(Of String)
        Get
            ' Reading this triggers the lazy fills of the DalmeRia and rowset maps. IDs are
            ' deduplicated and sorted, then Union appends "93", "00" and "7Q", skipping any
            ' already present, so these end the list unsorted. Example: collected {"93","11"}
            ' gives "11","93","00","7Q".
            Return ElementConfigTables.Keys.Select(Function(x) x.TableID) _
                .Union(ElementConfigTables.Values.Where(Function(y) y IsNot Nothing).SelectMany(Function(z) z.ToArray()).ToArray().Select(Function(x) x.TableID)) _
                .Union(DalmeRiaElementConfigTables.Keys.Select(Function(x) x.TableID)) _
                .Union(DalmeRiaElementConfigTables.Values.Where(Function(y) y IsNot Nothing).SelectMany(Function(z) z.ToArray()).ToArray().Select(Function(x) x.TableID)) _
                .Union(RowSetConfigTables.Keys.Select(Function(x) x.TableID)) _
                .Union(RowSetConfigTables.Values.Where(Function(y) y IsNot Nothing).SelectMany(Function(z) z.ToArray()).ToArray().Select(Function(x) x.TableID)) _
                .Distinct() _
                .OrderBy(Function(y) y) _
                .Union(New String() {"93", "00", "7Q"}) _
                .ToList()
        End Get
    End Property

    Friend ReadOnly Property ProductionReadOnlyConfigTables As String()
        Get
            ' A new array is built on each read, so callers cannot change the backing list through
            ' it.
            Return mColProductionReadOnlyConfigTables.ToArray()
        End Get
    End Property

    Public ReadOnly Property BaseConfigTableIDs As List(Of String)
        Get
            ' Unlike AllConfigTableIDs, this holds main table IDs only plus "93" and "00", in
            ' enumeration order without sorting; Union drops duplicates.
            Return ElementConfigTables.Keys.Select(Function(x) x.TableID) _
                .Union(DalmeRiaElementConfigTables.Keys.Select(Function(x) x.TableID)) _
                .Union(RowSetConfigTables.Keys.Select(Function(x) x.TableID)) _
                .Union(New String() {"93", "00"}) _
                .ToList()
        End Get
    End Property

    ''' <summary>
    ''' True for a rowset main table or any rowset sub table; the main test looks up the TableMap
    ''' entry, the sub test compares TableID strings.
    ''' </summary>
    Friend Function IsRowSetTableID(strTableID As String) As Boolean
        If RowSetConfigTables.ContainsKey(mdGlobals.TableMap(strTableID)) Then
            Return True
        End If
        Return RowSetConfigTables.Values.Where(Function(y) y IsNot Nothing).SelectMany(Function(z) z.ToArray()).ToArray().Select(Function(x) x.TableID).ToArray().Contains(strTableID)
    End Function

    Friend Function IsMainRowSetTableID(strTableID As String) As Boolean
        Return RowSetConfigTables.ContainsKey(mdGlobals.TableMap(strTableID))
    End Function

    Friend Function IsSubRowSetTableID(strTableID As String) As Boolean
        Return RowSetConfigTables.Values.Where(Function(y) y IsNot Nothing).SelectMany(Function(z) z.ToArray()).ToArray().Select(Function(x) x.TableID).ToArray().Contains(strTableID)
    End Function

    ''' <summary>
    ''' Returns Nothing both for IDs that are not rowset sub tables and for rowset main tables
    ''' themselves.
    ''' </summary>
    Friend Function MainRowSetTableID(strSubRowSetTableID As String) As String
        If IsSubRowSetTableID(strSubRowSetTableID) Then
            For Each kvp As KeyValuePair(Of TableMap.Entry, TableMap.Entry()) In RowSetConfigTables
                ' The first main table in the dictionary's enumeration order whose sub array holds
                ' the entry wins.
                If kvp.Value IsNot Nothing AndAlso kvp.Value.Contains(mdGlobals.TableMap(strSubRowSetTableID)) Then
                    Return kvp.Key.TableID
                End If
            Next
        End If
        Return Nothing
    End Function


#End Region

#Region "Properties - Rowset configuration"

    ''' <summary>
    ''' On first read, registers those of the IDs 74, 75, 76 and 7B that exist in TableMap as rowset
    ''' main tables with no sub tables.
    ''' </summary>
    Friend ReadOnly Property RowSetConfigTables As Dictionary(Of TableMap.Entry, TableMap.Entry())
        Get
            ' The flag is tested outside the lock, so two threads can both run the loop. The Find
            ' checks let a second run add nothing.
            If Not mbOldEventTypeTablesAdded Then
                SyncLock mcolRowSetConfigTables
                    For Each strTableID As String In New String() {"74", "75", "76", "7B"}
                        If mdGlobals.TableMap.ContainsKey(strTableID) Then
                            ' "76" is filed with the product configuration tables, the other three
                            ' with the system configuration tables; each list is checked by
                            ' TableID before adding.
                            If strTableID = "76" Then
                                SyncLock mColProductConfigTables
                                    If mColProductConfigTables.Find(Function(x) x.TableID = strTableID) Is Nothing Then
                                        mColProductConfigTables.Add(mdGlobals.TableMap(strTableID))
                                    End If
                                End SyncLock
                            Else
                                SyncLock mColSystemConfigTables
                                    If mColSystemConfigTables.Find(Function(x) x.TableID = strTableID) Is Nothing Then
                                        mColSystemConfigTables.Add(mdGlobals.TableMap(strTableID))
                                    End If
                                End SyncLock
                            End If
                            If mcolRowSetConfigTables.Keys.ToList().Find(Function(x) x.TableID = strTableID) Is Nothing Then
                                mcolRowSetConfigTables.Add(mdGlobals.TableMap(strTableID), Nothing)
                            End If
                        End If
                    Next
                    ' Set even if none of the IDs exist in TableMap, so the registration is never
                    ' retried.
                    mbOldEventTypeTablesAdded = True
                End SyncLock
            End If
            Return mcolRowSetConfigTables
        End Get
    End Property

    Friend ReadOnly Property TrippleKeyOwnerFields As Dictionary(Of String, String)
        Get
            ' The dictionary itself is returned, so changes made by a caller are seen by every
            ' reader.
            Return marrTrippleKeyOwnerFields
        End Get
    End Property

#End Region

#Region "Properties - Main configuration mapping between folder and main table"

    ''' <summary>
    ''' Mapped base paths are tested as case-insensitive prefixes in the dictionary's enumeration
    ''' order, and the first match wins, so a base path that prefixes another can shadow it. Without
    ''' any match, DummyTable() is returned rather than Nothing.
    ''' </summary>
    Friend Function GetTableFromPath(strPath As String) As TableMap.Entry
        For Each kvp As KeyValuePair(Of TableMap.Entry, String) In TablePathMapping
            If ExtensionMethods.StartsWithCI(strPath, kvp.Value) Then
                ' For an .xml file under the product or accounting base path, the file name is
                ' looked up as an entity. A non-empty table ID from it takes precedence; otherwise
                ' the folder's own table is returned.
                If ExtensionMethods.IsAnyOf(Of String)(kvp.Value, New String() {ProductConfigurationBasePath, AccountingConfigurationBasePath}) AndAlso ExtensionMethods.EndsWithCI(strPath, ".xml") Then
                    Dim strTableID As String = mdGlobals.TableMap.TableIDbyEntity(New clFileName(strPath).FileName)
                    If IsNotEmpty(strTableID) Then
                        Return mdGlobals.TableMap(strTableID)
                    End If
                End If
                Return kvp.Key
            End If
        Next
        Return DummyTable()
    End Function

#End Region


End Module
