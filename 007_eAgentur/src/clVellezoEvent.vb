' Turns event records and their attached documents into a JSON export object, and sets table IDs
' for import. The overridden SetTableId and SetSpecialFields hooks fill the table ID, category and
' file, and may build a composite key. Each resolved file is registered in the settings' MetaInfo
' under its zip path. GetOpendataEventsForTarget queries the events linked to a target row and
' builds one object per attached document. GetEventKeys splits such a composite key back apart.
' The global UseCentralEvents switch decides which path runs, and also gates SetTableIDForImport.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class clVellezoEvent
  Inherits clOpenDataObject


#Region "Constructors"
  Public Sub New()
    MyBase.New()
  End Sub


  Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
    MyBase.New(oSettings, oRow)
  End Sub
#End Region

#Region "Data Properties"
  ''' <summary>
  ''' Defaults to "7K"; SetTableId and SetTableIDForImport overwrite it, so TableID reports the
  ''' table that was actually read or will be written.
  ''' </summary>
  Private mstrTableID As String = "7K"


  Public Overrides ReadOnly Property TableID As String
    Get
      Return mstrTableID
    End Get
  End Property


  ''' <summary>
  ''' Each FieldIDs list gives one field per source table, its prefix matching the table IDs 72, 71,
  ''' 70 and 7K or 7Q used elsewhere in this class; Category's last entry is the same 7Q806 field
  ''' SetSpecialFields reads.
  ''' </summary>
  <JsonProperty("date")>
  <FieldIDs(New String() {"72002",
          "71002",
          "70002",
          "7K806"})>
  Public Property [Date] As Date

  <JsonProperty("category")>
  <FieldIDs(New String() {"72809",
          "71809",
          "70809",
          "7Q806"})>
  Public Property Category As String

  <JsonProperty("subject")>
  <FieldIDs(New String() {"72005",
          "71005",
          "70005",
          "7K804"})>
  Public Property Subject As String

  ''' <summary>
  ''' Has no FieldIDs; only SetSpecialFields sets it, to the zip-relative name of a file that
  ''' already exists or was downloaded.
  ''' </summary>
  <JsonProperty("file")>
  Public Property File As String


  <JsonProperty("customfields")>
  Public Overrides Property CustomFields As clCustomField()
    Get
      Return MyBase.CustomFields
    End Get
    Set(value As clCustomField())
      MyBase.CustomFields = value
    End Set
  End Property


  ''' <summary>
  ''' Excluded from JSON; the override only adds the attribute and passes through to the base
  ''' property.
  ''' </summary>
  <JsonIgnore>
  Public Overrides Property MimevelFields As clMimevelField()
    Get
      Return MyBase.MimevelFields
    End Get
    Set(value As clMimevelField())
      MyBase.MimevelFields = value
    End Set
  End Property
#End Region

#Region "Message Overrides"
  Protected Overrides Sub SetTableId(oIdentifier As clRowIdentifier)
    MyBase.SetTableId(oIdentifier)
    ' Keeps the identifier's table so TableID follows the loaded row rather than the default.
    mstrTableID = oIdentifier.TableID
  End Sub


  Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
    Dim strFieldFile As String = ""
    Dim riFile As clRowIdentifier = Nothing
    ' Central mode expects exactly one 7Q document sub-row, as built by
    ' GetOpendataEventsForTarget; any other shape leaves category and file unset.
    If Settings.DBProps.UseCentralEvents.Value Then
      If oRow.SubRows.Count = 1 AndAlso
         oRow.SubRows.First.TableID = "7Q" Then
        Dim oSubRow As clRowData = oRow.SubRows.First
        EditExportRow(oSubRow, oSettings)
        Category = oSubRow.FieldData("7Q806", Nothing).ValueString
        strFieldFile = oSubRow.FieldData("7Q801", Nothing).ValueString
        riFile = oSubRow.Identifier
        ' The key is only extended while it is still the event row's own ID and the document's
        ' real key is its own ID, giving WebFullID "+" the 7Q813 value; GetEventKeys undoes this.
        If Key.Equals(oRow.WebFullID) AndAlso
           GetRealKey(oSettings, oSubRow) = oSubRow.WebFullID Then
            Key = oRow.WebFullID & "+" & oSubRow.FieldData("7Q813", Nothing).ValueString
          End If
      End If

    Else
      ' Legacy mode takes the file from whatever field the archive config names for this row's
      ' table, if the row has that field.
      Dim oArchive As New clArchive.clArchiveConfig(oRow.TableID)
      If oRow.ContainsField(oArchive.FileFieldID) Then
        strFieldFile = oRow.FieldData(oArchive.FileFieldID, Nothing).ValueString
      End If
      riFile = oRow.Identifier
    End If

    ' Files without an allowed extension are ignored, leaving File empty.
    If IsNotEmpty(strFieldFile) AndAlso
       strFieldFile.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then
      strFieldFile = FixPath(strFieldFile)
      ' Stripping the default archive path gives the name inside the zip; a path outside that
      ' folder is unchanged by Replace, so only its file name is used.
      Dim strZipFilePath As String = strFieldFile.Replace(clArchiveStorage.DefaultArchivePath, "")
      If strZipFilePath.Equals(strFieldFile) Then strZipFilePath = IO.Path.GetFileName(strFieldFile)
      ' OrElse means the download is only attempted when the file is not already in archive
      ' storage; if both fail, nothing is registered.
      If clArchiveStorage.Exists(strFieldFile) OrElse DownloadWebDocument(oSettings.DataBlock, riFile, strFieldFile, Nothing) Then
        Dim oFileInfo As New clOpenDataMetaInfo.clOpenDataFileInfo
        Dim oFileName As New clFileName(strZipFilePath)
        ' A leading "<key>_" prefix is stripped, e.g. key 123 and "123_report.pdf" gives
        ' "report.pdf", unless a registered file from a different source path already uses that
        ' zip path, in which case the original name is kept.
        If oFileName.FileName.StartsWith(riFile.Key & "_") Then
          Dim strOriginalFileName As String = oFileName.FileName
          oFileName.FileName = oFileName.FileName.Substring((riFile.Key & "_").Length)
          File = oFileName.BuildUp
          For Each oExistingInfo As clOpenDataMetaInfo.clOpenDataFileInfo In oSettings.MetaInfo.FileInfos
            If oExistingInfo.ZipFilePath.Equals(File) AndAlso Not oExistingInfo.FilePath.Equals(strFieldFile) Then
              oFileName.FileName = strOriginalFileName
              Exit For
            End If
          Next
        End If
        File = oFileName.BuildUp
        oFileInfo.ZipFilePath = File
        oFileInfo.Key = Key
        oFileInfo.FilePath = strFieldFile
        oFileInfo.Identifiers.Add(riFile)
        ' Adds a new entry on every call; nothing here merges entries with the same source path.
        oSettings.MetaInfo.FileInfos.Add(oFileInfo)
      End If
    End If
  End Sub
#End Region

#Region "Eigene Funktionen"
  Public Shared Function GetOpendataEventsForTarget(oSettings As clOpenDataSettings, oTarget As clRowIdentifier) As List(Of clVellezoEvent)
    Dim lstEvents As New List(Of clVellezoEvent)
    ' Returns an empty list in legacy mode or when any of the 7L, 7K or 7Q key fields is excluded.
    If Settings.DBProps.UseCentralEvents.Value AndAlso
       Not oSettings.ExcludeFields.Contains("7L000") AndAlso
       Not oSettings.ExcludeFields.Contains("7K000") AndAlso
       Not oSettings.ExcludeFields.Contains("7Q000") Then

      Dim oVellezoSQLEvent As New clSQLQueryNew(xtbl.EE.Table, enSqlFlags.None)
      oVellezoSQLEvent.From.AddTable(xtbl.FI.Table, JOIN_TYPE.LEFT_JOIN)
      oVellezoSQLEvent.From.AddTable(xtbl.ER.Table, JOIN_TYPE.INNER_JOIN)
      oVellezoSQLEvent.Fields.AddRange(xtbl.EE.Table.Fields)
      oVellezoSQLEvent.Fields.AddRange(xtbl.FI.Table.Fields)
      oVellezoSQLEvent.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget,
                                                                                   "7L801", "7L802",
                                                                                   "7L800"))
      ' Keeps documents whose 7Q809 flag is False, and also rows without a document, where 7Q000
      ' is null from the left join.
      Dim oTis As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
      oTis.AddSimplePart("7Q809", False)
      oTis.AddSimplePart("7Q000", Nothing)
      oVellezoSQLEvent.Where.Parts.Add(oTis)
      ' An empty AllowedDocuments list means no category filter.
      If oSettings.AllowedDocuments.Length > 0 Then
      oVellezoSQLEvent.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7Q806", oSettings.AllowedDocuments))
      End If
      Dim rdEvents As clRowData
      For Each rdEvents In oVellezoSQLEvent.GetHierarchicalRowDataList(oSettings.DataBlock)
        For Each rdTis As clRowData In rdEvents.SubRows
          ' Each event/document pair becomes its own clone with a single sub-row, the shape
          ' SetSpecialFields requires; an event with no sub-rows yields nothing.
          Dim oHierarchicalEvent As clRowData = rdEvents.Clone
          oHierarchicalEvent.SubRows.Clear()
          oHierarchicalEvent.SubRows.Add(rdTis)
          ' Both the event row and its document sub-row must pass the required-field check.
          If CheckRowForRequiredFields(oHierarchicalEvent, oSettings.MetaInfo, Nothing) AndAlso
             CheckRowForRequiredFields(oHierarchicalEvent.SubRows.First, oSettings.MetaInfo, Nothing) Then
            Dim oEvent As New clVellezoEvent(oSettings, oHierarchicalEvent)
            ' Events with a resolved file are recorded as exported under the document's
            ' identifier; events without a file are kept unrecorded, and any other outcome is
            ' dropped.
            If IsNotEmpty(oEvent.File) AndAlso
               oEvent.File.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then
              oSettings.MetaInfo.AddExportedData(rdTis.Identifier, oEvent.Key)
              lstEvents.Add(oEvent)
            ElseIf IsEmpty(oEvent.File) Then
              lstEvents.Add(oEvent)
            End If
          End If
        Next
      Next
    End If
    Return lstEvents
  End Function


  Protected Overrides Sub SetTableIDForImport(riTarget As clRowIdentifier)
    ' Only the legacy model maps the target table to an event table: B0 and 10 go to 72, 50 to 71,
    ' 20 to 70, anything else throws; central mode keeps the current table ID.
    If Not Settings.DBProps.UseCentralEvents.Value Then
      Select Case riTarget.TableID
        Case "B0"
          mstrTableID = "72"

        Case "50"
          mstrTableID = "71"

        Case "10"
          mstrTableID = "72"

        Case "20"
          mstrTableID = "70"

        Case Else
          Throw New mdEService.clOpenDataException(_TF("Set Referenz Property altes Ereignismodell, Target hat falsche Tabelle"))
      End Select
    End If
  End Sub


  Public Shared Function GetEventKeys(oSettings As clOpenDataSettings, key As String) As Tuple(Of String, String)
    Dim strContactKey As String = key
    Dim strTiKey As String = key
    ' Only a key with exactly three '+' is treated as composite and split at the last one, e.g.
    ' "A+B+C+T" gives contact key "A+B+C" and document key "T"; other keys return unchanged in
    ' both slots.
    If key.ToCharArray.Where(Function(ch As Char)
                               Return ch.Equals("+"c)
                             End Function).Count = 3 Then
      Dim iPos As Integer = key.LastIndexOf("+"c)
      strContactKey = key.Substring(0, iPos)
      strTiKey = key.Substring(iPos + 1)
      ' An empty tail skips the lookup and the check, returning the truncated contact key and an
      ' empty document key.
      If strTiKey.Length > 0 Then
        Dim oTisSQL As New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
        oTisSQL.Fields.Add("7Q000")
        oTisSQL.Where.AddSimplePart("7Q813", strTiKey)
        oTisSQL.Where.AddSimplePart("7Q999", oSettings.OpendataOwner)
        oTisSQL.Where.AddSimplePart("7Q809", False)
        ' The tail is looked up as a 7Q813 value for this owner among rows with 7Q809 False; on a
        ' match it is replaced by the serialized 7Q identifier of the first row.
        Dim rdTis As clRowData = oTisSQL.GetFirstRowData(oSettings.DataBlock)
        If rdTis IsNot Nothing Then
          strTiKey = New clRowIdentifier(rdTis.RawData(0), oSettings.OpendataOwner, "7Q").Serialize
        End If

        ' Both parts must end in '+' followed by exactly two characters; e.g. "A+B+C" has its last
        ' '+' at 3, not length minus 3 = 2, so both keys fall back to the full input.
        If Not strContactKey.LastIndexOf("+"c) = strContactKey.Length - 3 OrElse
           Not strTiKey.LastIndexOf("+"c) = strTiKey.Length - 3 Then ' Verbindung besteht zu mehreren Ereignissen
          strContactKey = key
          strTiKey = key
        End If
      End If
    End If
    Return New Tuple(Of String, String)(strContactKey, strTiKey)
  End Function

#End Region

End Class
