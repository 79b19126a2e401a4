' Collects rows to be added, updated or deleted and writes them in one batch. AddNew and
' FieldValue build new rows, and the AddSave and AddDelete overloads queue rows or row objects,
' whose SaveBulk and DeleteBulk receive this collector. DeDupe limits each row to its first
' queueing. Save, SaveAnonymise and SaveApplyConfig all run Save_int, which assigns counter keys,
' passes the lists to clDataEngine, calls the finalizers with reloaded rows and then empties the
' lists. Every list change inside the class happens under SyncLock Me, and Dispose discards
' whatever is still queued.
Imports System.Collections
Imports System.Collections.Concurrent
Imports eAgentur.clRowData

Public Class clRowObjectsBulk
    Implements IDisposable

    ''' <summary>
    ''' Each entry pairs a queued row with an optional finalizer, which Save invokes with the row as
    ''' reloaded after saving.
    ''' </summary>
    Public DeleteList As New List(Of Tuple(Of clRowData, Action(Of clRowData)))
    Public UpdateList As New List(Of Tuple(Of clRowData, Action(Of clRowData)))
    Public AddNewList As New List(Of Tuple(Of clRowData, Action(Of clRowData)))
    ''' <summary>
    ''' Holds every row already queued by AddSave or AddDelete, so a row sent to delete first is not
    ''' saved later, and the reverse.
    ''' </summary>
    Public DeDupe As New List(Of clRowData)
    ''' <summary>Die zuletzt mit AddNew angelegte Zeile, deren Felder FieldValue setzt.</summary>
    Private moNewRow As clRowData

    ''' <summary> Legt eine neue Zeile der Tabelle an (Schlüssel beim Speichern, Besitzer Standard) und sammelt sie.
    ''' </summary>
    Public Sub AddNew(oTable As mdFieldmap.TableMap.Entry)
        ' The key is left Nothing so that Save_int can fill it from the counter when the table's
        ' key field is an auto counter.
        moNewRow = New clRowData(New clRowIdentifier(Nothing, oTable))
        moNewRow.Status = enRowStatus.enPreparedForAdding
        ' The status set above routes the row into AddNewList; with no finalizer, Save never calls
        ' back for it.
        AddSave(moNewRow, Nothing)
    End Sub

    ''' <summary> Feldwert der zuletzt mit AddNew angelegten Zeile.
    ''' </summary>
    Public Property FieldValue(strFieldID As String) As Object
        Get
            ' Requires a prior AddNew, since moNewRow is Nothing until then and reading or setting
            ' a field would throw.
            Return moNewRow.FieldData(strFieldID).Value
        End Get
        Set(value As Object)
            moNewRow.SetFieldData(strFieldID, value)
        End Set
    End Property

    Friend Sub AddSave(oRowObject As clRowObjectsBase, fFinalizer As Action(Of clRowData))
        AddSave(oRowObject.Row, fFinalizer)
    End Sub
    Friend Sub AddSave(arrRowObject As IEnumerable(Of clRowObjectsBase))
        ' ToList materialises the sequence first; Nothing entries are skipped, and each object
        ' queues itself through its own SaveBulk.
        arrRowObject.ToList.ForEach(Sub(oRowObject As clRowObjectsBase)
                                        If oRowObject IsNot Nothing Then
                                            oRowObject.SaveBulk(Me)
                                        End If
                                    End Sub)
    End Sub

    Friend Sub AddDelete(oRowObject As clRowObjectsBase, fFinalizer As Action(Of clRowData))
        AddDelete(oRowObject.Row, fFinalizer)
    End Sub
    Friend Sub AddDelete(arrRowObject As IEnumerable(Of clRowObjectsBase))
        arrRowObject.ToList.ForEach(Sub(oRowObject As clRowObjectsBase)
                                        If oRowObject IsNot Nothing Then
                                            oRowObject.DeleteBulk(Me)
                                        End If
                                    End Sub)

    End Sub

    Friend Sub AddSave(arrRowObject As IEnumerable(Of clRowData))
        arrRowObject.ToList.ForEach(Sub(oRowObject As clRowData)
                                        If oRowObject IsNot Nothing Then
                                            oRowObject.SaveBulk(Me)
                                        End If
                                    End Sub)
    End Sub

    Friend Sub AddDelete(arrRowObject As IEnumerable(Of clRowData))
        arrRowObject.ToList.ForEach(Sub(oRowObject As clRowData)
                                        If oRowObject IsNot Nothing Then
                                            oRowObject.DeleteBulk(Me)
                                        End If
                                    End Sub)
    End Sub

    Friend Sub AddSave(oRowObject As clRowData, fFinalizer As Action(Of clRowData))
        SyncLock Me
            ' Duplicates are detected by reference, so two distinct row objects for the same
            ' record are both queued.
            If DeDupe.Exists(Function(d As clRowData) ReferenceEquals(d, oRowObject)) Then Exit Sub
            DeDupe.Add(oRowObject)
            If oRowObject.Status = enRowStatus.enPreparedForAdding Then
                AddNewList.Add(New Tuple(Of clRowData, Action(Of clRowData))(oRowObject, fFinalizer))
            Else
                UpdateList.Add(New Tuple(Of clRowData, Action(Of clRowData))(oRowObject, fFinalizer))
            End If
        End SyncLock
    End Sub

    Friend Sub AddDelete(oRowObject As clRowData, Optional fFinalizer As Action(Of clRowData) = Nothing)
        SyncLock Me
            ' Unlike AddSave, this uses List.Contains and therefore the row type's equality rather
            ' than a reference comparison.
            If DeDupe.Contains(oRowObject) Then Exit Sub
            DeDupe.Add(oRowObject)
            ' The row is still recorded in DeDupe, so a later AddSave of the same unsaved row is
            ' ignored as well.
            If oRowObject.Status = enRowStatus.enPreparedForAdding Then
                ' wasn't saved -> nothing to delete
            Else
                DeleteList.Add(New Tuple(Of clRowData, Action(Of clRowData))(oRowObject, fFinalizer))
            End If
        End SyncLock
    End Sub

    Public Function Save(DataBlock As clDataBlock, Optional strUser As String = Nothing, Optional oProgress As clProgressCallback = Nothing, Optional bUpdateObjects As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As IEnumerable(Of clRowData)
        Return Save_int(DataBlock, strUser, oProgress, bUpdateObjects, bAnonymise:=False, oSaveSession, bApplyConfig:=False)
    End Function

    ''' <summary> Saves the collected changes anonymised </summary>
    ''' <param name="DataBlock">      The data block.</param>
    ''' <param name="strUser">        The user.</param>
    ''' <param name="oProgress">      The progress callback.</param>
    ''' <param name="bUpdateObjects"> True to update objects.</param>
    ''' <param name="oSaveSession">      The Save Session.</param> 
    Public Function SaveAnonymise(DataBlock As clDataBlock, Optional strUser As String = Nothing, Optional oProgress As clProgressCallback = Nothing, Optional bUpdateObjects As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As IEnumerable(Of clRowData)
        Return Save_int(DataBlock, strUser, oProgress, bUpdateObjects, bAnonymise:=True, oSaveSession, bApplyConfig:=False)
    End Function

    Public Function SaveApplyConfig(DataBlock As clDataBlock, Optional strUser As String = Nothing, Optional oProgress As clProgressCallback = Nothing, Optional bUpdateObjects As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As IEnumerable(Of clRowData)
        Return Save_int(DataBlock, strUser, oProgress, bUpdateObjects, bAnonymise:=False, oSaveSession, bApplyConfig:=True)
    End Function

    Private Function Save_int(DataBlock As clDataBlock, strUser As String, oProgress As clProgressCallback, bUpdateObjects As Boolean, bAnonymise As Boolean, ByVal oSaveSession As clDataBlock.clSaveSession, bApplyConfig As Boolean) As IEnumerable(Of clRowData)
        Dim lstIdentifiersNewRecords As New List(Of clRowData)
        SyncLock Me
            ' Snapshot of the new rows, so that the keys assigned below are present in the exact
            ' array handed to the data engine.
            Dim arrNewData As clRowData() = (From tp In AddNewList Select tp.Item1).ToArray
            ' Only rows whose key field is an auto counter and whose key is still empty get a key,
            ' with one counter request per table. For example, three such rows of table "39" and
            ' two of "8B" lead to two CounterValueBulk calls, with counts 3 and 2.
            For Each a In (From rd In arrNewData Where rd.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP AndAlso String.IsNullOrEmpty(rd.Key) Group By TableID = rd.TableID Into Rows = Group)
                Dim ids As String() = clCounter.GetInstance.CounterValueBulk(DataBlock, a.TableID, a.Rows.Count)
                Dim i As Integer = 0
                For Each oData As clRowData In a.Rows
                    oData.Key = ids(IncAfter(i, 1))
                Next
            Next
            ' One progress step is reserved for each queued add, update and delete.
            If oProgress IsNot Nothing Then oProgress.ProgressMax = AddNewList.Count + UpdateList.Count + DeleteList.Count

            ' Anonymise is checked before apply-config, but no public entry point sets both flags.
            If bAnonymise Then

                lstIdentifiersNewRecords.AddRange(clDataEngine.AddNewData_Anonymise(DataBlock, oProgress, arrNewData, strUser, oSaveSession))
                clDataEngine.UpdateData_Anonymise(DataBlock, oProgress, (From tp In UpdateList Select tp.Item1).ToArray, strUser, oSaveSession)

            ElseIf bApplyConfig Then

                lstIdentifiersNewRecords.AddRange(clDataEngine.AddNewData_ApplyConfig(DataBlock, oProgress, arrNewData, strUser, oSaveSession))
                clDataEngine.UpdateData_ApplyConfig(DataBlock, oProgress, (From tp In UpdateList Select tp.Item1).ToArray, strUser, oSaveSession)

            Else

                lstIdentifiersNewRecords.AddRange(clDataEngine.AddNewData(DataBlock, oProgress, arrNewData, strUser, oSaveSession))
                clDataEngine.UpdateData(DataBlock, oProgress, (From tp In UpdateList Select tp.Item1).ToArray, strUser, oSaveSession)

            End If

            ' Deletes run after the adds and updates in every mode, with the same user and save
            ' session.
            clDataEngine.DeleteData(DataBlock, oProgress, (From tp In DeleteList Select tp.Item1).ToArray, True, strUser, oSaveSession)

            If bUpdateObjects Then
                ' All queued rows are reloaded in one query, so that finalizers see the stored
                ' state, including new keys.
                Dim rd() As clRowData = DataBlock.QueryRows(DeDupe.ToArray, False)
                For Each l In {UpdateList, AddNewList, DeleteList}
                    For Each i In l
                        ' Entries without a finalizer, such as rows from AddNew, are skipped.
                        If i.Item2 Is Nothing = False Then
                            Dim d As clRowData = rd.FirstOrDefault(Function(r As clRowData) r.Identifier = i.Item1.Identifier)
                            ' When no reloaded row matches the identifier (for example, after a
                            ' delete), the finalizer gets a fresh row with that identifier marked
                            ' as prepared for adding.
                            If d Is Nothing Then
                                d = New clRowData(i.Item1.Identifier)
                                d.Status = enRowStatus.enPreparedForAdding
                            End If
                            i.Item2.Invoke(d)
                        End If
                    Next
                Next
            End If

            ' The lists are cleared only on success; if anything above throws, the lock is
            ' released and the queued rows remain.
            AddNewList.Clear()
            UpdateList.Clear()
            DeleteList.Clear()

            DeDupe.Clear()
        End SyncLock

        ' Contains only what the AddNewData variants returned for the new rows; updates and
        ' deletes add nothing.
        Return lstIdentifiersNewRecords
    End Function

    ''' <summary> Verwirft, was noch nicht gespeichert wurde.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing is written here; the queues are only emptied.
        SyncLock Me
            AddNewList.Clear()
            UpdateList.Clear()
            DeleteList.Clear()
            DeDupe.Clear()
        End SyncLock
    End Sub


End Class
