' Builds the ordered list of sync tasks from the configured table lists, and holds the small
' helper types the sync worker uses for status, progress, import results and cancellation.
' GetDefaultSyncChain first creates one SyncTaskSimple per known table and owner. It then lets the
' export, import, master and common lists set each entry's action, flags and filter, and finally
' turns the entries into SyncTask objects in fixed passes. clFileUploadProgress adapts a
' clProgressCallback to the transfer progress interface, and SyncCancelToken combines its own flag
' with the BackgroundWorker's pending cancellation.
Imports System.ComponentModel
Imports System.Text.RegularExpressions


Partial Public Class clSyncSystem
Inherits BackgroundWorker
Implements clInetTransfer.IProgress


#Region "Export-Context"

Partial Public Class clSyncTaskList
    Inherits List(Of SyncTask)

    ''' <summary> Kennungen hinter einer Tabelle der Tabellenliste, z. B. "7q(IncDocs;abc)": Dokumente mitnehmen, Referenzen prüfen. </summary>
    Private Const IncludeDocumentsTag As String = "IncDocs"
    ''' <summary>
    ''' Short form of the include-documents tag; it is only recognized as a whole ';'-separated part
    ''' and never gets a ';' inserted after it.
    ''' </summary>
    Private Const IncludeDocumentsTag2 As String = "IncDoc"
    ''' <summary>
    ''' Owner part that sets CheckReferences on the entry.
    ''' </summary>
    Private Const CheckReferencesTag As String = "ChkRef"

    ''' <summary>
    ''' Parameters left as Nothing fall back to the stored database settings; an empty string is
    ''' kept and contributes no entries. The result order is fixed: field map uploads, common
    ''' downloads, downloads, uploads and transfer placeholders, then deletes in reverse entry
    ''' order. FilterSyncType, when given, keeps only tasks whose Action is in the array, so an
    ''' empty array returns an empty list.
    ''' </summary>
    Public Shared Function GetDefaultSyncChain(oDataBlock As clDataBlock,
                                                Optional TablesExport As String = Nothing,
                                                Optional TablesImport As String = Nothing,
                                                Optional TablesMaster As String = Nothing,
                                                Optional TablesCommon As String = Nothing,
                                                Optional FilterSyncType As enSyncType() = Nothing,
                                                Optional bListFieldmapSingleEntries As Boolean = False,
                                                Optional bMimevelPublicDataStack As Boolean = False) As clSyncTaskList
        Dim enSync As enSyncSimpleType

        Dim oTaskList As New clSyncTaskList()

        Dim strTableList As String = ""
        ' Default table IDs in the order entries are created; tables from the configured lists
        ' that are not yet in the string are appended, so this order also drives every later pass.
        Dim strFMs As String = "01, 02, 04, 07, 06, 05, 08, 24, 21, 2B, 46, 59, 33, 54, 23, B1, B9, B0, H0, 45, 44, 2A, 18, 35, 58, 50, 12, 9G, 9H, 13, 10, 22, 26, 29, 6P, 6B, 6C, 6D, B2, 61, B4, B5, 2D, 80, 20, 74, 72, 15, 14, 25, 2E, 2C, 79, 73, 98, 9I, 2G, 2F, 30, 31, 36, 37, 38, 64, 6W, 66, 67, 19, 6G, 65, 68, 76, 70, 7K, 7S, 7R, 7Q, 7L, 60, 6M, 69, 62, 6A, 6E, 6F, 6H, G1, G0, 6U, 6V, 6L, 8C, G2, 6Q, 6I, 6N, 6S, 6T, 8B, 8A, 8E, 8F, 8G, 32, 34, 57, 56, 55, 27, 28, 5A, 52, 53, 51, 5B, 5C, 5D, 75, 71, B3, 7B, 7A, 7C, 7D, 7E, 7F, 7G, 7H, 7I, 81, 82, 97, 90, 63, 91, 93, 96, 99, 9A, 9D, 9E, 9R, 9S, 9U, A0, A1, A2, 77, 78, 6K, C0, C1, D0, D1, D2, D3, D4, D5, D6, D7, D8, D9, E0, E1, E2, E3, E4, E5, E6, E7, E8, E9, 39, Q2, P0, P5, P7, P1, P2, P3, P4, P6, Q3, Q0, Q1, Q4, Q5, Q6, C6, C7, C8, 9B, 6J, 7J, 7N, 7M, 7P, 7T, 7U, C4, C5, H2, 11, 2H, 2I"
        ' Keyed by SyncTaskSimple.Key, one entry per table and owner; entries start with their
        ' default action and are updated in place by the four lists.
        Dim dicSimple As New Dictionary(Of String, SyncTaskSimple)
        Dim oST As SyncTask
        Dim oSTS As SyncTaskSimple = Nothing

        ' A field is two characters, at least one a digit, followed either by free text up to the
        ' next comma or by a parenthesized part that may contain ';'. For "7q(IncDocs;abc)" the
        ' field group is the whole text; its first two characters are the table and the rest is
        ' the owner part.
        Dim reSplitConfigString As New Regex("(?<field>([0-9a-zA-Z][0-9]|[0-9][0-9a-zA-Z])([^\(,]*|(\([^\)]*\))))(,|$)")


        LogWithCallstackIfDebugEnabled("GetDefaultSyncChain Export={0}, Import={1} Master={2} Common={3}", TablesExport, TablesImport, TablesMaster, TablesCommon)

        If TablesExport Is Nothing Then TablesExport = Settings.DBProps.ExportTables.Value
        If TablesImport Is Nothing Then TablesImport = Settings.DBProps.ImportTables.Value
        If TablesMaster Is Nothing Then TablesMaster = Settings.DBProps.MasterTables.Value
        If TablesCommon Is Nothing Then TablesCommon = Settings.DBProps.CommonTables.Value

        LogWithCallstackIfDebugEnabled("GetDefaultSyncChain after applying Defaults Export={0}, Import={1} Master={2} Common={3}", TablesExport, TablesImport, TablesMaster, TablesCommon)

        For Each [oR] As Match In reSplitConfigString.Matches(TablesExport & "," & TablesImport & "," & TablesMaster & "," & TablesCommon)
            If [oR].Groups.Count > 0 Then
                Dim tbl = [oR].Groups("field").Value.Trim()
                ' Contains is a substring check, so a table already appearing anywhere in strFMs
                ' is not appended again.
                If strFMs.Contains(tbl) = False Then strFMs = strFMs & ", " & tbl
            End If
        Next

        Dim FMList() As String = Split(strFMs, ",", -1, CompareMethod.Text)
        For Each strFM In FMList
            Dim strTbl = MakeText(strFM).Trim()
            ' Only IDs known to TableMap get entries; Add throws on a duplicate key, so each table
            ' may resolve only once after MakeText.
            If TableMap.ContainsKey(strTbl) Then
                For Each oOwner In GetSyncOwners(oDataBlock, strTbl)
                    oSTS = New SyncTaskSimple(strTbl, oOwner)
                    dicSimple.Add(oSTS.Key, oSTS)
                Next
            End If
        Next


        ' Processed in this order, so later lists overwrite earlier ones: a table and owner named
        ' in both export and common ends up with enCommon and the common list's flags and filter.
        For lL As Integer = 0 To 3
            Select Case lL
                Case 0
                    strTableList = TablesExport
                    enSync = enSyncSimpleType.enExport
                Case 1
                    strTableList = TablesImport
                    enSync = enSyncSimpleType.enImport
                Case 2
                    strTableList = TablesMaster
                    enSync = enSyncSimpleType.enHoly
                Case 3
                    strTableList = TablesCommon
                    enSync = enSyncSimpleType.enCommon
            End Select

            For Each [oR] As Match In reSplitConfigString.Matches(strTableList)
                If [oR].Groups.Count > 0 Then
                    Dim strField As String = [oR].Groups("field").Value.Trim()
                    ' Everything after the two-character table ID is the owner part; for
                    ' "7qIncDocs" it is "IncDocs".
                    Dim strOwner As String = Mid(strField, 3, Integer.MaxValue)
                    strField = UCase$(Left(strField, 2))


                    If TableMap.ContainsKey(strField) Then
                        ' Owners of table 21 are the candidates for naming a specific owner inside
                        ' the owner part; the list is fetched again for every matched field.
                        Dim aSpecialOwners As List(Of clSyncOwner) = GetSyncOwners(oDataBlock, "21")
                        Dim aSpecialOwnerList As New List(Of clSyncOwner)
                        Dim bIncludeDocuments As Boolean = False
                        Dim bCheckReferences As Boolean = False
                        Dim strFilter As String = ""

                        ' One leading "(" and one trailing ")" are stripped, so "(IncDocs;abc)"
                        ' becomes "IncDocs;abc".
                        If strOwner.StartsWith("("c) Then
                            strOwner = Mid(strOwner, 2, Integer.MaxValue)
                        End If

                        If strOwner.EndsWith(")"c) Then
                            strOwner = Left(strOwner, strOwner.Length - 1)
                        End If

                        ' Inserts the missing separator after a leading IncDocs: "IncDocsabc"
                        ' becomes "IncDocs;abc", while exactly "IncDocs" or "IncDocs;..." is left
                        ' alone.
                        If strOwner.StartsWith(IncludeDocumentsTag, StringComparison.CurrentCultureIgnoreCase) AndAlso strOwner.Length > IncludeDocumentsTag.Length AndAlso Mid(strOwner, IncludeDocumentsTag.Length + 1, 1) <> ";" Then
                            strOwner = "IncDocs;" & Mid(strOwner, IncludeDocumentsTag.Length + 1, Integer.MaxValue)
                        End If

                        ' Each part is checked in turn: a matching table-21 owner
                        ' (case-insensitive) is collected, the document and reference tags set
                        ' flags, and any other part becomes the filter, with the last one winning
                        ' and keeping its original case. For "IncDocs;abc", IncludeDocuments is
                        ' set, and "abc" is either a special owner or the filter.
                        For Each strSOwnerOriginal In Split(strOwner, ";", -1, CompareMethod.Text)
                            Dim strSOwner As String = strSOwnerOriginal.ToLower()
                            If aSpecialOwners.Find(Function(o As clSyncOwner) EqualsCI(o.Owner, strSOwner)) IsNot Nothing Then
                                aSpecialOwnerList.Add(aSpecialOwners.Find(Function(o As clSyncOwner) EqualsCI(o.Owner, strSOwner)))
                            ElseIf EqualsCI(strSOwner, IncludeDocumentsTag) OrElse EqualsCI(strSOwner, IncludeDocumentsTag2) Then
                                bIncludeDocuments = True
                            ElseIf EqualsCI(strSOwner, CheckReferencesTag) Then
                                bCheckReferences = True
                            Else
                                strFilter = strSOwnerOriginal
                            End If
                        Next

                        ' Table 7Q always carries documents unless the debug flag switches this
                        ' off.
                        If strField = "7Q" AndAlso Not IsDebugFlagTrue("DISABLE_FILE_SYNC_FOR_FILE_TABLE", False) Then bIncludeDocuments = True

                        '--> kein Sondermandant definiert, dann alle als Mandanten anlegen
                        If aSpecialOwnerList.Count = 0 Then
                            aSpecialOwnerList = GetSyncOwners(oDataBlock, strField)
                        End If

                        For Each oOwner In aSpecialOwnerList
                            oSTS = New SyncTaskSimple(strField, oOwner)
                            ' Only existing entries are updated; a table and owner pair not
                            ' created from strFMs is ignored. Action, flags and filter are all
                            ' replaced, so a later list resets IncludeDocuments even if an earlier
                            ' one set it.
                            If dicSimple.ContainsKey(oSTS.Key) Then
                                dicSimple(oSTS.Key).Action = enSync
                                dicSimple(oSTS.Key).IncludeDocuments = bIncludeDocuments
                                dicSimple(oSTS.Key).CheckReferences = bCheckReferences
                                dicSimple(oSTS.Key).Filter = strFilter
                            End If
                        Next
                    End If
                End If
            Next
        Next

        ' Documente Synchronisieren wenn Pointer drin
        For Each oDictionaryEntry In dicSimple.ToArray.Where(Function(x) x.Value.TableID = "20" AndAlso x.Value.Action > enSyncSimpleType.enNoSync).Select(Function(x) x.Value)
            ' Only an import or export of table 20 pulls in table 80; other actions leave 80 as
            ' configured.
            If oDictionaryEntry.Action.IsAnyOf(enSyncSimpleType.enImport, enSyncSimpleType.enExport) Then
                '--> Holy, Common oder Private gilt auch für 7Q und 80, also haben wir schon einen Eintrag
                '--> Daher nur entgegengesetzten Download dazunehmen
                oSTS = New SyncTaskSimple("80", oDictionaryEntry.Owner)
                ' Replaces the freshly built object with the existing table-80 entry for the same
                ' owner, found by key; the indexer requires that entry to exist.
                oSTS = dicSimple(oSTS.Key)
                ' An 80 entry already configured by a list keeps its own settings; only an
                ' unsynced one inherits 20's action and reference check, without documents.
                If oSTS.Action = enSyncSimpleType.enNoSync Then
                    oSTS.Action = oDictionaryEntry.Action
                    oSTS.IncludeDocuments = False
                    oSTS.CheckReferences = oDictionaryEntry.CheckReferences
                End If
            End If

        Next

        '-- Create TaskList

        Dim oPD As clProgressCallback = Nothing
        ' The dialog advances in blocks of lStepSize entries, so it is updated once per 20
        ' entries.
        Dim lStep As Integer = 0, lStepSize As Integer = 20

        ' The dialog is shown only outside console mode and above 5000 entries; its total is five
        ' times the entry count because each of the five passes below walks all entries once.
        If ConsoleOnly = False AndAlso dicSimple.Count > 5000 Then
            oPD = New clProgressCallback(dicSimple.Count * 5)
        End If

        If oPD IsNot Nothing Then oPD.ShowDialog(Nothing)

        ' Maps a grouping key to the field map upload task already added, so further tables with
        ' the same key are appended to that task's TableID instead of creating new tasks.
        Dim oAddedFieldMapEntries As New Dictionary(Of String, SyncTask)

        If oPD IsNot Nothing Then
            oPD.MainMessage = _T("Erstelle FieldMap-Sync-Tasks", Nothing)
            lStep = 0
        End If

        Dim txTakeskey As String
        For Each oDictionaryEntry In dicSimple.Values

            If oPD IsNot Nothing Then lStep += 1
            If oPD IsNot Nothing AndAlso lStep Mod lStepSize = 0 Then
                oPD.Increment(lStepSize, _TF("Erstelle FieldMap Sync-Tasks ({0}/{1})", lStep, dicSimple.Count))
            End If

            Try
                If oDictionaryEntry.Action <> enSyncSimpleType.enNoSync Then
                    ' The grouped path needs single product field map upload to be on, a table
                    ' owner type of enOwnerProdukt or enOwnerMandant, and an owner that is not an
                    ' additional download owner; all other entries use the per-owner path below.
                    If UploadSingleProductFieldmap(bMimevelPublicDataStack) AndAlso TableMap(oDictionaryEntry.TableID).OwnerType.IsAnyOf(mdFieldmap.enOwnerType.enOwnerProdukt, mdFieldmap.enOwnerType.enOwnerMandant) AndAlso Not oDictionaryEntry.Owner.IsAdditionalDownloadOwner Then
                        Dim Owners As List(Of clSyncOwner) = GetSyncOwners(oDataBlock, oDictionaryEntry.TableID)
                        ' All owners of the table joined with '~', so owners 55 and 90 give
                        ' "55~90"; on the live server this is replaced by the database UID.
                        Dim OwnersString As String = String.Join("~"c, Owners.Select(Function(x) x.Owner))
                        '--> Hack: statt Owners(Produkt) = 91 nehmen wir eigentlich den Live-Server als Owner
                        '--> im Tabelle A7 gibt es nur einen Satz pro Produkt (ähnlich wie Admin)
                        '--> daher ist es wichtig, einen richtigen Eintrag in AddedFieldMapEntries anzulegen, um das Problem zu vermeiden,
                        '--> dass auf dem Live-Server A7 dreimal hochgeladen wird (einmal für die importierte A7 mit dem Owner 55 der Mandantengruppe,
                        '--> einmal für die A7 von SR+SYSTEM der Mandantengruppe 90 und einmal für die A7 des Live-Servers)
                        oST = New SyncTask(oDictionaryEntry, enSyncType.UploadFieldmap)

                        If SyncServerIsMimevelLive Then
                            OwnersString = Settings.DBProps.UID.StringValue
                            ' The key combines owners and CanSkip; in single-entry mode the table
                            ' ID is included too, so each table gets its own task. With owners
                            ' "55~90", CanSkip False and no single entries, the key is
                            ' "55~90False", and a second table with the same owners turns TableID
                            ' "01" into "01,02".
                            txTakeskey = OwnersString & oST.CanSkip.ToString()
                        ElseIf bListFieldmapSingleEntries Then
                            txTakeskey = oDictionaryEntry.TableID & OwnersString & oST.CanSkip.ToString()
                        Else
                            txTakeskey = OwnersString & oST.CanSkip.ToString()
                        End If

                        '--> Hack Ende
                        If bListFieldmapSingleEntries Then
                            txTakeskey &= "|productfieldmap"
                        End If
                        If Not oAddedFieldMapEntries.ContainsKey(txTakeskey) Then
                            oST.Username = oDictionaryEntry.Owner.Owner
                            oST.Owner = OwnersString ' siehe Hack
                            oTaskList.Add(oST)
                            oAddedFieldMapEntries(txTakeskey) = oST
                        ElseIf Not oAddedFieldMapEntries(txTakeskey).TableID.Contains(oDictionaryEntry.TableID) AndAlso bListFieldmapSingleEntries = False Then
                            oAddedFieldMapEntries.Item(txTakeskey).TableID &= "," & oDictionaryEntry.TableID
                        End If
                    Else
                        oST = New SyncTask(oDictionaryEntry, enSyncType.UploadFieldmap)
                        ' Per-owner key; in single-entry mode every entry becomes its own task and
                        ' the dictionary just holds the latest one.
                        txTakeskey = oDictionaryEntry.Owner.Owner & oST.CanSkip.ToString()
                        If bListFieldmapSingleEntries = False AndAlso oAddedFieldMapEntries.ContainsKey(txTakeskey) Then
                            oAddedFieldMapEntries.Item(txTakeskey).TableID &= "," & oDictionaryEntry.TableID
                        Else
                            oTaskList.Add(oST)
                            oAddedFieldMapEntries(txTakeskey) = oST
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failing entry is reported in a message box and skipped, and the loop continues
                ' with the next entry; the same holds in every pass below.
                MsgBox(_TF("Die Tabelle {0} ist eine ungültige Synchronisationseinstellung!", oDictionaryEntry.TableID), MsgBoxStyle.Exclamation)
            End Try
        Next


        If oPD IsNot Nothing Then
            oPD.MainMessage = _T("Erstelle Public-Sync-Tasks", Nothing)
            lStep = 0
        End If


        For Each oDictionaryEntry In dicSimple.Values

            If oPD IsNot Nothing Then lStep += 1
            If oPD IsNot Nothing AndAlso lStep Mod lStepSize = 0 Then
                oPD.Increment(lStepSize, _TF("Erstelle Public-Sync-Tasks ({0}/{1})", lStep, dicSimple.Count))
            End If

            Try
                ' Common entries become common downloads, except for additional download owners.
                If oDictionaryEntry.Owner.IsAdditionalDownloadOwner = False AndAlso oDictionaryEntry.Action = enSyncSimpleType.enCommon Then
                    oST = New SyncTask(oDictionaryEntry, enSyncType.DownloadCommon)
                    oTaskList.Add(oST)
                End If
            Catch ex As Exception
                MsgBox(_TF("Die Tabelle {0} ist eine ungültige Synchronisationseinstellung!", oDictionaryEntry.TableID), MsgBoxStyle.Exclamation)
            End Try
        Next

        If oPD IsNot Nothing Then
            oPD.MainMessage = _T("Erstelle Download-Sync-Tasks", Nothing)
            lStep = 0
        End If

        For Each oDictionaryEntry In dicSimple.Values

            If oPD IsNot Nothing Then lStep += 1
            If oPD IsNot Nothing AndAlso lStep Mod lStepSize = 0 Then
                oPD.Increment(lStepSize, _TF("Erstelle Download-Sync-Tasks ({0}/{1})", lStep, dicSimple.Count))
            End If

            Try
                ' Both export and import entries download first, and this includes entries of
                ' additional download owners.
                If IsOneOf(oDictionaryEntry.Action, enSyncSimpleType.enExport, enSyncSimpleType.enImport) Then
                    oST = New SyncTask(oDictionaryEntry, enSyncType.Download)
                    oTaskList.Add(oST)
                End If
            Catch ex As Exception
                MsgBox(_TF("Die Tabelle {0} ist eine ungültige Synchronisationseinstellung!", oDictionaryEntry.TableID), MsgBoxStyle.Exclamation)
            End Try
        Next

        If oPD IsNot Nothing Then
            oPD.MainMessage = _T("Erstelle Import/Export-Sync-Tasks", Nothing)
            lStep = 0
        End If

        For Each oDictionaryEntry In dicSimple.Values

            If oPD IsNot Nothing Then lStep += 1
            If oPD IsNot Nothing AndAlso lStep Mod lStepSize = 0 Then
                oPD.Increment(lStepSize, _TF("Erstelle Import/Export-Sync-Tasks ({0}/{1})", lStep, dicSimple.Count))
            End If

            Try
                If oDictionaryEntry.Owner.IsAdditionalDownloadOwner = False Then
                    ' Master (enHoly) entries upload here; additional download owners get neither
                    ' an upload nor a transfer task.
                    If oDictionaryEntry.Action = enSyncSimpleType.enHoly Then
                        oST = New SyncTask(oDictionaryEntry, enSyncType.Upload)
                        oTaskList.Add(oST)
                    ElseIf oDictionaryEntry.Action = enSyncSimpleType.enExport Then
                        '--> Pseudo-Eintrag für später
                        oST = New SyncTask(oDictionaryEntry, enSyncType.Transfer)
                        oTaskList.Add(oST)
                    End If
                End If
            Catch ex As Exception
                MsgBox(_TF("Die Tabelle {0} ist eine ungültige Synchronisationseinstellung!", oDictionaryEntry.TableID), MsgBoxStyle.Exclamation)
            End Try
        Next

        If oPD IsNot Nothing Then
            oPD.MainMessage = _T("Erstelle Delete-Sync-Tasks", Nothing)
            lStep = 0
        End If

        '-- Delete immer von unten nach oben
        For Each oDictionaryEntry In New clReverseIterator(Of SyncTaskSimple)(dicSimple.Values)

            If oPD IsNot Nothing Then lStep += 1
            If oPD IsNot Nothing AndAlso lStep Mod lStepSize = 0 Then
                oPD.Increment(lStepSize, _TF("Erstelle Delete-Sync-Tasks ({0}/{1})", lStep, dicSimple.Count))
            End If

            Try
                If oDictionaryEntry.Owner.IsAdditionalDownloadOwner = False Then
                    ' Delete tasks follow the reversed entry order and are created only for export
                    ' and master entries.
                    If oDictionaryEntry.Action = enSyncSimpleType.enExport OrElse oDictionaryEntry.Action = enSyncSimpleType.enHoly Then
                        oST = New SyncTask(oDictionaryEntry, enSyncType.UploadDeleted)
                        oTaskList.Add(oST)
                    End If
                End If
            Catch ex As Exception
                MsgBox(_TF("Die Tabelle {0} ist eine ungültige Synchronisationseinstellung!", oDictionaryEntry.TableID), MsgBoxStyle.Exclamation)
            End Try
        Next

        ' Closes the dialog after all five passes.
        If oPD IsNot Nothing Then oPD.Done(True)

        If FilterSyncType IsNot Nothing Then
            '--> Eigener Filter für Upload/Download/Delete
            For lI As Integer = oTaskList.Count - 1 To 0 Step -1
                If Array.IndexOf(FilterSyncType, oTaskList.Item(lI).Action) = -1 Then
                    oTaskList.RemoveAt(lI)
                End If
            Next
        End If

        Return oTaskList
    End Function

End Class

#End Region


#Region "SyncSystem Status"

''' <summary>
''' Status text for a task, plus a flag marking it finished.
''' </summary>
Public Class clStatusReport
    Public Status As String
    Public Task As SyncTask
    Public Done As Boolean
End Class

''' <summary>
''' Plain record pairing a record ID and owner with a replication timestamp.
''' </summary>
Public Class clIdOwnerReplicationDateStatus
    Public Id As String
    Public Owner As String
    Public ReplicationDate As DateTime
End Class

''' <summary>
''' Adapts a clProgressCallback to the transfer progress interface, so a file transfer can check for
''' user cancellation and report status text; a Nothing callback is tolerated.
''' </summary>
Private Class clFileUploadProgress
    Implements clInetTransfer.IProgress
    Private oProgress As clProgressCallback
    Private lSize As Long

    Sub New(oProgress As clProgressCallback, lSize As Long)
        Me.oProgress = oProgress
        Me.lSize = lSize
    End Sub

    Public ReadOnly Property CancellationPending() As Boolean Implements clInetTransfer.IProgress.CancellationPending
        Get
            If (oProgress IsNot Nothing) Then
                ' User cancellation in the dialog reads as a pending cancellation for the
                ' transfer; without a dialog the property returns False.
                Return oProgress.UserTerminated
            End If
            Return False
        End Get
    End Property

    Public Sub NotifyStatus(strStatus As String) Implements clInetTransfer.IProgress.NotifyStatus
        ' Status text goes to the sub-progress line with a zero increment; nothing happens when no
        ' callback was given.
        oProgress?.SubProgress(0, strStatus)
    End Sub
End Class

''' <summary>
''' Fields filled by a table import: error text, continuation values and the number of rows
''' downloaded.
''' </summary>
Public Class clImportTableResult
    Public ErrorMessage As String
    Public ContinuationID As String
    Public ContinueFromDate As Date?
    Public RowsDownloaded As Integer
End Class

''' <summary>
''' Counters and merge conflicts collected during an import.
''' </summary>
Public Class clImportStats
    Public Conflicts As New List(Of clMergeConflict)
    Public AddNew As Integer = 0
    Public Update As Integer = 0
    Public [Delete] As Integer = 0
    Public Overrides Function ToString() As String
        Dim strVal As String

        ' Each non-zero counter contributes "label=value ". Trimming and replacing spaces with ",
        ' " then turns AddNew 3 and Delete 1 into "(Neu=3, Gelöscht=1)", while all zeros return
        ' "(keine Änderungen)".
        strVal = IIf(AddNew > 0, "Neu=" & AddNew.ToString() & " ", String.Empty) &
                 IIf(Update > 0, "Akt=" & Update.ToString() & " ", String.Empty) &
                 IIf([Delete] > 0, "Gelöscht=" & [Delete].ToString() & " ", String.Empty)

        If String.IsNullOrEmpty(strVal) Then
            Return "(keine Änderungen)"
        End If
        strVal = strVal.Trim
        strVal = strVal.Replace(" ", ", ")
        strVal = "(" & strVal & ")"
        Return strVal
    End Function
End Class

''' <summary>
''' Cancellation state for sync code: it reports cancel when either its own flag is set or the
''' worker has a pending cancellation.
''' </summary>
Friend Class SyncCancelToken

    Private mbCancel As Boolean = False
    Private moBG As BackgroundWorker
    ''' <summary>
    ''' Optional description and exception that go with a cancellation; this class never sets them
    ''' itself.
    ''' </summary>
    Public Reason As String = Nothing
    Public Exception As Exception = Nothing

    Sub New(oBackgroundWorker As BackgroundWorker)
        moBG = oBackgroundWorker
    End Sub

    Friend Sub CancelAsyncInternal()
        mbCancel = True
        ' CancelAsync is called only when the worker supports cancellation, since BackgroundWorker
        ' throws otherwise; the own flag is set either way.
        If moBG IsNot Nothing AndAlso moBG.WorkerSupportsCancellation Then moBG.CancelAsync()
    End Sub
    Public Property Cancel() As Boolean
        Get
            ' True once the flag is set or the worker reports a pending cancellation.
            Return mbCancel = True OrElse (moBG IsNot Nothing AndAlso moBG.CancellationPending)
        End Get
        Set(value As Boolean)
            ' Any assignment sets the flag, including False; it cannot be cleared through this
            ' property.
            mbCancel = True
        End Set
    End Property
End Class

#End Region

End Class
