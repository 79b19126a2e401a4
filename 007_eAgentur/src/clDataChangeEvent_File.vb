' Handles change events for records whose field "7Q801" holds a storage provider path. Before an
' insert or update, it fills the counter field and derives the designation and extension from the
' file name. When an insert or update really changes the provider, it splits the record in two.
' The row being saved is rewritten in place with its old provider and "7Q809" set, while a clone
' under a new auto-counter key receives the changed fields and is saved separately. The shared
' mReallyMovedFiles dictionary lets other code report a move already carried out through
' AddReallyMovedFile, so that Run lets that one save through without splitting and then forgets
' the pair.
Imports eAgentur.Tools

Public Class clDataChangeEvent_File
  Inherits clDataChangeEventMgr.clMessage

  'Temporäre Liste, je nach Bedarf löschbar
  Private Shared mReallyMovedFiles As New Generic.Dictionary(Of String, String)

  ''' <summary>
  ''' Returns Nothing on every path that does not throw; errors in the designation step are only
  ''' logged.
  ''' </summary>
  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
    Dim oState As New Text.StringBuilder
    Dim strOldStorageProvider As String
    Dim strNewStorageProvider As String

    Dim oTempFieldData As clRowData.clFieldData

    ' Passing only oRowOld makes GetFieldData return the stored value, or an empty field when
    ' there is no old row, so strOldStorageProvider is empty on a first insert.
    oTempFieldData = GetFieldData(lType, Nothing, Nothing, oRowOld, "7Q801")
    strOldStorageProvider = oTempFieldData.ValueString

    ' The new value comes from the diff row, then the old row, and on a first insert (no diff and
    ' no old row) from the new row.
    oTempFieldData = GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "7Q801")
    strNewStorageProvider = oTempFieldData.ValueString

    'Designation und Data type werden immer beim Speichern berechnet -------
    If (lType And (clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update)) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then

      'Systemspalte Designation / DataType ----------------------------------------------------
      '"Designation" aufteilen in Name, ggf. Nummerierung und Endung.
      'Anmerkung: Der interne Datenname (Key) wird immer 1-zu-1 übernommen.
      oTempFieldData = GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "7Q813")
      ' An empty "7Q813" gets the next counter value from the data engine; an existing value is
      ' never replaced.
      If oTempFieldData.Empty Then
        oSQL.AddFieldAndValue(New clRowData.clFieldData("7Q813", DataBlock.GetDataEngine().CounterValue(DataBlock, "7Q813")))
      End If

      Try
        If IsNotEmpty(strNewStorageProvider) Then

          Dim lStrName As String = strNewStorageProvider
          ' When the provider really changes (compared case-insensitively) and the old one is not
          ' the e-mail file name constant, the name is taken from the old value, which matches the
          ' provider the existing row keeps in the split below.
          If IsNotEmpty(strOldStorageProvider) AndAlso Not strOldStorageProvider.EqualsCI(strNewStorageProvider) AndAlso strOldStorageProvider <> clArchive.cstrFilenameEMail Then lStrName = strOldStorageProvider
          Dim lFileName As New clFileName
          lFileName.SplitUp(lStrName)

          'Zur Sicherheit nur setzen, wenn die Bezeichnung nicht gesetzt wurde.
          oTempFieldData = GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "7Q800")
          If oTempFieldData.Empty Then
            oTempFieldData = GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "7Q000")
            Dim lStrBezeichnung As String = oTempFieldData.ValueString
            Dim lStrNewBezeichnung As String = lFileName.FileName
            ' Strips a leading "<7Q000>_" prefix: with "7Q000" = "20000001" and file name
            ' "20000001_original", the designation becomes "original". If "7Q000" is empty, the
            ' prefix tested is just "_".
            If lStrNewBezeichnung.StartsWith(lStrBezeichnung & "_") Then
              'Wenn erwünscht FileName ohne Datenname; z.B.: 20000001_original.pdf
              lStrNewBezeichnung = lStrNewBezeichnung.Substring(lStrBezeichnung.Length + 1)
            End If

            oSQL.AddFieldAndValue(New clRowData.clFieldData("7Q800", lStrNewBezeichnung))
          End If

          oTempFieldData = GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "7Q802")
          If oTempFieldData.Empty Then
            oSQL.AddFieldAndValue(New clRowData.clFieldData("7Q802", lFileName.Extension))
          End If

        End If
      Catch ex As Exception
        ' Errors are logged and swallowed, so a bad file name does not block the save; the fields
        ' simply stay unset.
        LogException("clDataChangeEvent_File.Update FI_Designation And FI_DataType", ex)
      End Try
    End If

    ' Skipped for archive-storage changes and config application. There is no Before/After test
    ' here, so this block runs in every phase that carries AddNew or Update.
    If (lType And (clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update)) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.ChangedArchiveStorage) = 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig) = 0 Then

      ' Compares the values after FixPath, so spellings that FixPath normalises to the same path
      ' count as unchanged. An old value equal to the e-mail file name constant never triggers a
      ' move.
      If (MakeText(FixPath(strNewStorageProvider)).EqualsCI(FixPath(strOldStorageProvider)) = False) AndAlso strOldStorageProvider <> clArchive.cstrFilenameEMail Then

        'Konstellation prüfen:
        'Es existiert ein alter Storage und der neue ist wirklich anders
        If (IsNotEmpty(strOldStorageProvider) AndAlso Not strOldStorageProvider.EqualsCI(strNewStorageProvider)) OrElse
           ((oDiffRow.ContainsField("7Q803") AndAlso IsNotEmpty(strOldStorageProvider) AndAlso Not (strOldStorageProvider.EqualsCI(strNewStorageProvider)))) Then

          ' During synchronisation a record must not leave the default storage for another
          ' storage; the save is aborted with an exception.
          If (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) > 0 AndAlso
             clArchiveStorage.IsDefaulStorage(strOldStorageProvider) AndAlso Not clArchiveStorage.IsDefaulStorage(strNewStorageProvider) Then

            Throw New mimevel.common.Exceptions.MimevelException(mdGlobals._TF("Der Storageprovider darf beim FI-Datensatz {0} beim Sync nicht vom Default-Storage {1} zu einem anderen Storage {2} geändert werden.", oRowNew.Key, strOldStorageProvider, strNewStorageProvider))

          End If

          Dim mbolAlreadyMoved As Boolean = False
          SyncLock mReallyMovedFiles
            ' A reported move only counts if it went to exactly this new value.
            mbolAlreadyMoved = mReallyMovedFiles.ContainsKey(strOldStorageProvider) AndAlso mReallyMovedFiles(strOldStorageProvider) = strNewStorageProvider
          End SyncLock

          If Not mbolAlreadyMoved Then
            'Wenn das Dokument schon einmal zu Eloarchive verschoben wurde sprich Default Pfad enthält, Provider eLoarchive und Eloarchive Web_ID in Ordnung dann LÄUFT MIGRATION NICHT WEITER
            If strOldStorageProvider.StartsWithCI(clArchiveStorage.DefaultArchivePath) AndAlso TypeOf clArchiveStorage.DefaultStorage Is clEloArchiveStorageProvider AndAlso
              strOldStorageProvider.EndsWithCI(oRowOld.WebFullID & "." & New clFileName(strOldStorageProvider).Extension) AndAlso
              strNewStorageProvider.EndsWithCI(oRowOld.WebFullID & "." & New clFileName(strNewStorageProvider).Extension) Then 'prüfung ob webfullID übereinstimmt und ob default pfad enthalten Datei nicht bewegen da migriert
              Exit Function
            End If
            ' Reloads the stored row and clones it for adding under a fresh auto-counter key of
            ' the FI table with the same owner; this clone carries the change.
            Dim lOldFIRowData As clRowData = DataBlock.QueryRow(oRowNew.Identifier, False).CloneForAddNew(DataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.FI.Table, oRowNew.Owner).Key)

            ' Copies every changed field, including the new provider, onto the clone.
            For Each lFieldEntry As mdFieldmap.FieldMap.Entry In oDiffRow.Fields
              lOldFIRowData.SetFieldData(oDiffRow.FieldData(lFieldEntry))
            Next
            lOldFIRowData.SetFieldData("7Q802", "", False)
            ' The pending statement for the existing row is rewritten to keep the old provider and
            ' set "7Q809", then executed at once, so the original row stays on the old file.
            oTempFieldData = New clRowData.clFieldData("7Q801", strOldStorageProvider)
            oSQL.Values.Item("7Q801") = oTempFieldData.GetSQL()
            oSQL.AddFieldAndValue(New clRowData.clFieldData("7Q809", True))
            DataBlock.ExecLayer.Execute(oSQL.SQL)

            oTempFieldData = lOldFIRowData.FieldData("7Q800")
            ' A designation equal to the row's WebFullID is cleared on the clone instead of being
            ' copied.
            If oTempFieldData.ValueString = oRowNew.Identifier.WebFullID Then lOldFIRowData.SetFieldData("7Q800", Nothing, False)

            lOldFIRowData.Save(DataBlock)
          Else
            ' The reported move is consumed. This save keeps the new provider without a split, and
            ' a later change of the same old value is handled as a real move again.
            SyncLock mReallyMovedFiles
              mReallyMovedFiles.Remove(strOldStorageProvider)
            End SyncLock
          End If
        End If
      End If
    End If

    If oState.Length > 0 Then
      Throw New mdGlobals.clLocalizedException("Speichern fehlgeschlagen: {0}", vbCrLf + oState.ToString)
    End If
  End Function

  ''' <summary>
  ''' Resolution order: on a first insert (only oRowNew given) the new row. Otherwise, when an old
  ''' row exists, the diff row if it contains the field, else the old row. With no old row, an empty
  ''' field is returned, so a diff without an old row is ignored. A missing field always yields an
  ''' empty clFieldData with the requested ID, never Nothing.
  ''' </summary>
  Private Function GetFieldData(lType As clDataChangeEventMgr.enChangeEventMessageType, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData

    If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso Not oRowNew Is Nothing Then
      'Ersterfassung -> nur newData verwenden
      If Not oRowNew.ContainsField(strFieldID) Then
        Return New clRowData.clFieldData(strFieldID)
      Else
        Return oRowNew.FieldData(strFieldID)
      End If
    Else
      If Not oRowOld Is Nothing Then
        'Es kann nur oldData verwendet werden. Nur dann, wenn es in beiden nicht enthalten ist, diesen Wert 
        If Not oDiffRow Is Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
          Return oDiffRow.FieldData(strFieldID)
        Else
          If Not oRowOld.ContainsField(strFieldID) Then
            Return New clRowData.clFieldData(strFieldID)
          Else
            Return oRowOld.FieldData(strFieldID)
          End If
        End If
      Else
        Return New clRowData.clFieldData(strFieldID)
      End If
    End If
  End Function

  ''' <summary>
  ''' Registers a move already performed, to be consumed by the next Run for that old value.
  ''' Dictionary.Add throws if the same old path is registered again before it has been consumed.
  ''' </summary>
  Public Shared Sub AddReallyMovedFile(strOldFilePath As String, strNewFilePath As String)
    SyncLock mReallyMovedFiles
      mReallyMovedFiles.Add(strOldFilePath, strNewFilePath)
    End SyncLock
  End Sub

End Class
