' Maps event records to and from an exchange object that is serialized as JSON or XML.
' Settings.DBProps.UseCentralEvents switches between two models. The central model uses parent
' rows with 7Q subrows, linked to targets through 7L relation rows; the older model uses the
' tables 72, 71 and 70. On export, GetOpendataEventsForTarget builds one instance per subrow, and
' SetSpecialFields fills category, visibility, file and key and registers the file in the shared
' MetaInfo.FileInfos list. On import, SetTableIDForImport picks the table and SetReferences writes
' relation and file rows, matching File against that same list.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class clOpenDataEvent
    Inherits clOpenDataObject

    ''' <summary>
    ''' Starts as "7K". SetTableId replaces it with the row identifier's table, and
    ''' SetTableIDForImport replaces it with 72, 71 or 70 under the older model, so TableID reports
    ''' whichever of these ran last.
    ''' </summary>
    Private mstrTableID As String = "7K"

    Public Sub New()
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return mstrTableID
        End Get
    End Property

#Region "XML Felder"

    ''' <summary>
    ''' Each FieldIDs list gives one field ID per table, in the order 72, 71, 70, followed by the 7K
    ''' or 7Q field. Category's 7Q806 is the same field SetSpecialFields reads from the subrow.
    ''' </summary>
    <JsonProperty("date")>
    <XmlElement(ElementName:="date")>
    <FieldIDs(New String() {"72002", "71002", "70002", "7K806"})>
    Public Property [Date] As DateTime

    <JsonProperty("category")>
    <XmlElement(ElementName:="category")>
    <FieldIDs(New String() {"72809", "71809", "70809", "7Q806"})>
    Public Property Category As String

    <JsonProperty("subject")>
    <XmlElement(ElementName:="subject")>
    <FieldIDs(New String() {"72005", "71005", "70005", "7K804"})>
    Public Property Subject As String

    ''' <summary>
    ''' Has no FieldIDs, so only SetSpecialFields fills it, with the zip-relative path of a document
    ''' that exists or could be downloaded. SetReferences reads it back to find that entry in
    ''' MetaInfo.FileInfos.
    ''' </summary>
    <JsonProperty("file")>
    <XmlElement(ElementName:="file")>
    Public Property File As String

    ''' <summary>
    ''' Has no 7K entry, because SetSpecialFields reads 7K808 directly and combines it with the
    ''' subrow's 7Q808.
    ''' </summary>
    <JsonProperty("public")>
    <XmlElement(ElementName:="public")>
    <FieldIDs(New String() {"72804", "71804", "70804"})>
    Public Property [Public] As Boolean


    <JsonProperty("comment")>
    <XmlElement(ElementName:="comment")>
    <FieldIDs(New String() {"72006", "71006", "70006", "7K805"})>
    Public Property Comment As String

    ''' <summary>
    ''' Overridden only to attach the exchange names; the value is still stored in the base class.
    ''' </summary>
    <JsonProperty("xpectofields")>
    <XmlElement(ElementName:="xpectofield")>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Runs the base logic first, then keeps the identifier's table so TableID reports the row's
    ''' real table instead of the "7K" default.
    ''' </summary>
    Protected Overrides Sub SetTableId(oIdentifier As clRowIdentifier)
        MyBase.SetTableId(oIdentifier)
        mstrTableID = oIdentifier.TableID
    End Sub


    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        Dim strFileName As String = ""
        Dim riFileSource As clRowIdentifier = Nothing

        If oRow.ContainsField("7K808") Then
            [Public] = oRow.FieldData("7K808").ValueBoolean
        End If

        ' Central model: the subrow supplies category, file name and file source. A row with zero
        ' or several subrows keeps only its 7K808 visibility, which is why
        ' GetOpendataEventsForTarget passes in clones that each hold exactly one subrow.
        If Settings.DBProps.UseCentralEvents.Value Then
            If oRow.SubRows.Count = 1 AndAlso oRow.SubRows.First.TableID = "7Q" Then
                'only one event can be exported
                Dim oEventRow = oRow.SubRows.First
                EditExportRow(oEventRow, oSettings)

                Category = oEventRow.FieldData("7Q806").ValueString
                strFileName = oEventRow.FieldData("7Q801").ValueString
                riFileSource = oEventRow.Identifier

                If oEventRow.ContainsField("7Q808") Then
                    ' The event is public if either the parent or the subrow is flagged public.
                    [Public] = [Public] OrElse oEventRow.FieldData("7Q808").ValueBoolean
                End If

                ' Example: Key still equals the parent WebFullID and the subrow's real key is its
                ' own WebFullID. Key then becomes that parent WebFullID plus "+" plus the subrow's
                ' 7Q813 value. SetReferences and GetEventKeys later split such a key at its third
                ' "+".
                If Key.Equals(oRow.WebFullID) AndAlso GetRealKey(oSettings, oEventRow) = oEventRow.WebFullID Then
                    Key = $"{oRow.WebFullID}+{oEventRow.FieldData("7Q813").ValueString}"
                End If
            End If
        Else
            ' Older model: clArchiveConfig selects the file field from the row's table, and the
            ' row itself is the file source.
            Dim oArchiveConfig As New clArchive.clArchiveConfig(oRow.TableID)
            If oRow.ContainsField(oArchiveConfig.FileFieldID) Then
                strFileName = oRow.FieldData(oArchiveConfig.FileFieldID).ValueString
            End If
            riFileSource = oRow.Identifier
        End If

        ' A file is registered only when a name exists and its extension is in
        ' AllowedFileExtensions; otherwise File stays empty.
        If IsNotEmpty(strFileName) AndAlso strFileName.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then

            Dim strFullPath As String = FixPath(strFileName)

            ' Fix paths to new model
            Dim strZipFilePath = strFullPath.Replace(clArchiveStorage.DefaultArchivePath, "")
            ' The zip path is the full path with DefaultArchivePath removed. If that text does not
            ' occur, Replace returns the same string, so only the bare file name is kept and the
            ' file sits at the zip root.
            If strZipFilePath.Equals(strFullPath) Then strZipFilePath = IO.Path.GetFileName(strFullPath)


            ' A file that is missing locally is fetched through DownloadWebDocument. If that fails
            ' too, nothing is registered and File stays empty, so GetOpendataEventsForTarget still
            ' exports the event, just without a document.
            If clArchiveStorage.Exists(strFullPath) OrElse DownloadWebDocument(oSettings.DataBlock, riFileSource, strFullPath) Then
                Dim oFileInfo As New clOpenDataMetaInfo.clOpenDataFileInfo
                Dim ofn As New clFileName(strZipFilePath)

                ' Removes a "{source key}_" prefix from the zip name, e.g. "123_report.pdf" with
                ' source key 123 becomes "report.pdf". If another registered entry already uses
                ' that zip path for a different full path, the prefixed name is restored so the
                ' zip entries stay distinct.
                If ofn.FileName.StartsWith($"{riFileSource.Key}_") Then
                    Dim oldFileName = ofn.FileName
                    ofn.FileName = ofn.FileName.Substring($"{riFileSource.Key}_".Length)
                    File = ofn.BuildUp
                    For Each oFi In oSettings.MetaInfo.FileInfos
                        If oFi.ZipFilePath.Equals(File) AndAlso Not oFi.FilePath.Equals(strFullPath) Then
                            ofn.FileName = oldFileName
                            Exit For
                        End If
                    Next


                End If

                ' At this point ofn holds either the stripped or the restored name, so this
                ' BuildUp sets the final File. The FileInfo ties zip path, full path, event key
                ' and source identifier together for SetReferences.
                File = ofn.BuildUp
                oFileInfo.ZipFilePath = File
                oFileInfo.Key = Key
                oFileInfo.FilePath = strFullPath
                oFileInfo.Identifiers.Add(riFileSource)
                oSettings.MetaInfo.FileInfos.Add(oFileInfo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Central model only: visibility is written to both the subrow field 7Q808 and the parent
    ''' field 7K808. SetReferences takes the 7Q entries of this list for the subrow.
    ''' </summary>
    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim result = MyBase.GetSpecialFields(oSettings, riTarget)

        If Settings.DBProps.UseCentralEvents.Value Then
            result.Add(New clRowData.clFieldData("7Q808", [Public]))
            result.Add(New clRowData.clFieldData("7K808", [Public]))
        End If

        Return result
    End Function


    Public Shared Function GetOpendataEventsForTarget(oSettings As clOpenDataSettings,
                                                      oTarget As clRowIdentifier) As List(Of clOpenDataEvent)
        Dim result As New List(Of clOpenDataEvent)

        ' Returns an empty list under the older model, or when any of 7L000, 7K000 or 7Q000 is
        ' excluded.
        If Settings.DBProps.UseCentralEvents.Value AndAlso
            Not oSettings.ExcludeFields.Contains("7L000") AndAlso
           Not oSettings.ExcludeFields.Contains("7K000") AndAlso
            Not oSettings.ExcludeFields.Contains("7Q000") Then
            ' ER is inner-joined, so only events with a relation row are returned. FI is
            ' left-joined, so events without a subrow can still pass the filter through a null
            ' 7Q000.
            Dim oSQ As New clSQLQueryNew(xtbl.EE.Table, enSqlFlags.None)
            oSQ.From.AddTable(xtbl.FI.Table, JOIN_TYPE.LEFT_JOIN)
            oSQ.From.AddTable(xtbl.ER.Table, JOIN_TYPE.INNER_JOIN)

            oSQ.Fields.AddRange(xtbl.EE.Table.Fields)
            oSQ.Fields.AddRange(xtbl.FI.Table.Fields)
            ' The target is matched by key, owner and table ID in 7L801, 7L802 and 7L800, the same
            ' fields SetReferences fills.
            oSQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget, "7L801", "7L802", "7L800"))

            ' Keeps subrows whose 7Q809 is false, plus rows that have no subrow at all.
            Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            oFilter.AddSimplePart("7Q809", False)
            oFilter.AddSimplePart("7Q000", Nothing)
            oSQ.Where.Parts.Add(oFilter)

            ' An empty AllowedDocuments list means there is no category restriction.
            If oSettings.AllowedDocuments.Length > 0 Then oSQ.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7Q806", oSettings.AllowedDocuments))

            For Each oRow In oSQ.GetHierarchicalRowDataList(oSettings.DataBlock)
                ' Each subrow becomes its own event on a clone of the parent that holds only that
                ' subrow. A parent without subrows yields no event here, because this inner loop
                ' does not run.
                For Each oSubrow In oRow.SubRows
                    Dim oClonedRow = oRow.Clone
                    oClonedRow.SubRows.Clear()
                    oClonedRow.SubRows.Add(oSubrow)
                    ' Both the parent and the single subrow must pass the required-field check.
                    If CheckRowForRequiredFields(oClonedRow, oSettings.MetaInfo) AndAlso CheckRowForRequiredFields(oClonedRow.SubRows.First, oSettings.MetaInfo) Then
                        Dim oEvent As New clOpenDataEvent(oSettings, oClonedRow)
                        ' An event with a file is recorded in MetaInfo as exported under its key,
                        ' and one whose file has a disallowed extension is dropped. An event
                        ' without a file is still added.
                        If IsNotEmpty(oEvent.File) Then
                            If Not oEvent.File.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then Continue For

                            oSettings.MetaInfo.AddExportedData(oSubrow.Identifier, oEvent.Key)
                        End If
                        result.Add(oEvent)
                    End If
                Next
            Next
        End If

        Return result

    End Function


    ''' <summary>
    ''' Only the older model changes the table: B0 and 10 map to 72, 50 maps to 71, 20 maps to 70,
    ''' and any other target table throws. Under the central model TableID is left unchanged.
    ''' </summary>
    Protected Overrides Sub SetTableIDForImport(riTarget As clRowIdentifier)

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
                    Throw New clOpenDataException(_TF("Set Referenz Property altes Ereignismodell, Target hat falsche Tabelle"))
            End Select

        End If

    End Sub

    ''' <summary>
    ''' riTarget is required even though it is optional. Central model: ensures an ER relation
    ''' between the event row and the target, fills the matching or a new FI subrow, and records the
    ''' import in an interface relation. Older model: sets the event row's link field to the target.
    ''' In both models File is looked up in MetaInfo.FileInfos to tie the document to the saved row.
    ''' </summary>
    Protected Overrides Sub SetReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData,
                                          Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)

        If riTarget Is Nothing Then Throw New clOpenDataException(_T(""))

        If Settings.DBProps.UseCentralEvents.Value Then
            'neue Ereignismodell
            If riTarget Is Nothing Then Throw New clOpenDataException(_T(""))


            Dim strKeyEventSearch As String = Key
            Dim strKeySubEventSearch As String = Key

            ' Ordnerkey besteht aus Ereignis + Unterereignischlüssel:  'Schlüssel des Ereignisses+Unterereignis+Schlüssel
            Dim oSubflowFileInfoRow As clRowData = Nothing


            ' Example: Key "A+B+C+D" is split at the third "+" into "A+B+C" and "D". A key with
            ' any other number of "+" keeps Key for both parts.
            If Key.ToCharArray.Where(Function(cTest) cTest.Equals("+"c)).Count = 3 Then
                Dim ix = Key.IndexOf("+"c)
                ix = Key.IndexOf("+"c, ix + 1)
                ix = Key.IndexOf("+"c, ix + 1)
                strKeyEventSearch = Key.Substring(0, ix)
                strKeySubEventSearch = Key.Substring(ix + 1)

                ' Looks for a subrow with 7Q813 equal to the suffix, 7Q809 false, 7Q67K pointing
                ' to this event row, and the FI default owner. If one is found, its WebFullID
                ' replaces the suffix and that row is reused below.
                If strKeySubEventSearch.Length > 0 Then
                    Dim oSQ As New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
                    oSQ.Where.AddSimplePart("7Q813", strKeySubEventSearch)
                    oSQ.Where.AddSimplePart("7Q809", False)
                    oSQ.Where.AddSimplePart("7Q67K", oRow.Identifier.Key)
                    oSQ.Where.AddSimplePart("7Q999", xtbl.FI.Table.DefaultOwner)
                    oSubflowFileInfoRow = oSQ.GetFirstRowData(oSettings.DataBlock)

                    If oSubflowFileInfoRow IsNot Nothing Then strKeySubEventSearch = oSubflowFileInfoRow.WebFullID
                End If

                ' Each part must end in "+" followed by exactly two characters, otherwise both
                ' fall back to Key. "A+B+C" fails, because its last "+" is at 3 while Length-3 is
                ' 2. A suffix without "+" passes only if it is two characters long, since
                ' LastIndexOf then returns -1.
                If strKeyEventSearch.LastIndexOf("+"c) <> strKeyEventSearch.Length - 3 OrElse strKeySubEventSearch.LastIndexOf("+"c) <> strKeySubEventSearch.Length - 3 Then
                    strKeyEventSearch = Key
                    strKeySubEventSearch = Key
                End If


            End If

            ' A relation row is created only once per pair of event row and target.
            Dim riKeyEventSource As clRowIdentifier = oRow.Identifier
            ' First Find OpenData Event
            Dim oSQEvent As New clSQLQueryNew(xtbl.ER.Table, enSqlFlags.None)
            oSQEvent.Where.AddSimplePart("7L67K", riKeyEventSource.Key)
            oSQEvent.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "7L801", "7L802", "7L800"))

            If oSQEvent.GetFirstRowData(oSettings.DataBlock) Is Nothing Then
                Dim oRowEventRelationData = oSettings.DataBlock.GetNewRowWithAutocounter(xtbl.ER.Table)
                oRowEventRelationData.SetFieldData("7L67K", riKeyEventSource.Key)
                oRowEventRelationData.SetFieldData("7L801", riTarget.Key)
                oRowEventRelationData.SetFieldData("7L802", riTarget.Owner)
                oRowEventRelationData.SetFieldData("7L800", riTarget.TableID)

                ' A new relation row goes through clDataEngine.AddNewData when a user name is
                ' given. Without a user name, or when the status is not prepared-for-adding, it is
                ' saved directly.
                If oRowEventRelationData.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso IsNotEmpty(strOpendataUser) Then
                    clDataEngine.AddNewData(oSettings.DataBlock, oRowEventRelationData, strOpendataUser)
                Else
                    oRowEventRelationData.Save(oSettings.DataBlock)
                End If

            End If

            ' If no 7Q813 match was found, the subrow is taken from the OpenData reference for the
            ' sub key, or created as a new row.
            If oSubflowFileInfoRow Is Nothing Then
                Dim riSubflowFileInfo = GetIdentifierForOpenDataReference(oSettings, strKeySubEventSearch, "7Q", GetOwner(oSettings))
                If riSubflowFileInfo IsNot Nothing Then
                    oSubflowFileInfoRow = oSettings.DataBlock.QueryRow(riSubflowFileInfo)
                Else
                    oSubflowFileInfoRow = oSettings.DataBlock.GetNewRowWithAutocounter(xtbl.FI.Table)
                End If

            End If

            ' Add all public data elements
            For Each oEventField In GetSpecialFields(oSettings, riTarget).Where(Function(oTestField) oTestField.FieldID.StartsWith("7Q"))
                ' Only the 7Q fields are copied. The explicit assignments below set category and
                ' visibility in either case.
                oSubflowFileInfoRow.SetFieldData(oEventField)
            Next

            ' now set the event specific fields
            oSubflowFileInfoRow.SetFieldData("7Q806", Category)
            oSubflowFileInfoRow.SetFieldData("7Q808", [Public])
            EditImportRow(oSubflowFileInfoRow, oSettings)

            ' Only a new subrow gets 7Q912, built from the OpenData owner and the sub key, and the
            ' 7Q67K link to the event row.
            If oSubflowFileInfoRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                oSubflowFileInfoRow.SetFieldData("7Q912", oSettings.OpendataOwner & "+" & strKeySubEventSearch)
                oSubflowFileInfoRow.SetFieldData("7Q67K", riKeyEventSource.Key)
            End If

            ' A new row added under a user name gets a fresh interface relation under Key. Any
            ' other row is saved, and its existing relation's import time is updated only if that
            ' relation points to this subrow.
            If oSubflowFileInfoRow.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso IsNotEmpty(strOpendataUser) Then
                clDataEngine.AddNewData(oSettings.DataBlock, oSubflowFileInfoRow, strOpendataUser)
                Dim oRelation = clInterfaceRelation.SetRelation(oSettings.DataBlock, oSubflowFileInfoRow.Identifier, "OpenData", oSettings.OpendataOwner, Key)
                oRelation.Imported = Date.Now
                oRelation.Save(oSettings.DataBlock)
            Else
                oSubflowFileInfoRow.Save(oSettings.DataBlock)

                Dim oRelation = clInterfaceRelation.GetRelationForExtId(oSettings.DataBlock, Key, "OpenData", oSettings.OpendataOwner, oSubflowFileInfoRow.TableID)
                If oRelation IsNot Nothing AndAlso oRelation.Identifier.Equals(oSubflowFileInfoRow.Identifier) Then
                    oRelation.Imported = Date.Now
                    oRelation.Save()
                End If
            End If

            If IsNotEmpty(File) Then
                ' File is normalized with GetOsIndependentFilePath before it is compared with the
                ' registered zip paths.
                Dim oZipFileInfo = oSettings.MetaInfo.FileInfos.Find(Function(oFileInfo) oFileInfo.ZipFilePath.Equals(GetOsIndependentFilePath(File)))

                If oZipFileInfo IsNot Nothing Then

                    If oZipFileInfo.Identifiers IsNot Nothing AndAlso Not oZipFileInfo.Identifiers.Contains(oRow.Identifier) Then
                        oZipFileInfo.Identifiers.Add(oSubflowFileInfoRow.Identifier)
                    End If

                Else

                    ' The error is logged only when FileInfos lists any files at all. Afterwards
                    ' the name and extension go into 7Q800 and 7Q802 and the subrow is saved
                    ' again.
                    If oSettings.MetaInfo.FileInfos.Count > 0 Then
                        mdLogger.LogError(NameOf(clOpenDataEvent) & ":" & NameOf(SetReferences), _TF("Could not find file {0} (OS Independent: {1}) in Zip (All files in zip: {2}) (Os Platform: Desc: {3}, Architecture: {4}, IsOsPlatformWindows: {5})", File, GetOsIndependentFilePath(File), String.Join(", ", oSettings.MetaInfo.FileInfos.Select(Function(oFileInfo) oFileInfo.ZipFilePath).ToArray), Runtime.InteropServices.RuntimeInformation.OSDescription, Runtime.InteropServices.RuntimeInformation.OSArchitecture, Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Windows)))
                    End If

                    Dim ofn As New clFileName(File)
                    oSubflowFileInfoRow.SetFieldData("7Q802", ofn.Extension)
                    oSubflowFileInfoRow.SetFieldData("7Q800", ofn.FileName)
                    oSubflowFileInfoRow.Save(oSettings.DataBlock)
                End If
            End If

        Else
            'altes ereignismodell

            Select Case riTarget.TableID
                ' The link field matches the table chosen in SetTableIDForImport: B0 and 10 use
                ' the 72 table, 50 uses 71 and 20 uses 70. Any other target throws.
                Case "B0"
                    oRow.SetFieldData("726B0", riTarget.Key)
                Case "50"
                    oRow.SetFieldData("71650", riTarget.Key)
                Case "10"
                    oRow.SetFieldData("72610", riTarget.Key)
                Case "20"
                    oRow.SetFieldData("70620", riTarget.Key)
                Case Else
                    Throw New clOpenDataException(_TF("Set Referenz Event altes Ereignismodell, Target hat falsche Tabelle"))
            End Select

            If IsNotEmpty(File) Then
                Dim oZipFileInfo = oSettings.MetaInfo.FileInfos.Find(Function(oFileInfo) oFileInfo.ZipFilePath.Equals(GetOsIndependentFilePath(File)))
                If oZipFileInfo IsNot Nothing Then
                    ' A matched file records this row's identifier, at most once.
                    If oZipFileInfo IsNot Nothing AndAlso oZipFileInfo.Identifiers IsNot Nothing AndAlso Not oZipFileInfo.Identifiers.Contains(oRow.Identifier) Then
                        oZipFileInfo.Identifiers.Add(oRow.Identifier)
                    End If
                Else

                    If oSettings.MetaInfo.FileInfos.Count > 0 Then
                        mdLogger.LogError(NameOf(clOpenDataEvent) & ":" & NameOf(SetReferences), _TF("Could not find file {0} (OS Independent: {1}) in Zip (All files in zip: {2}) (Os Platform: Desc: {3}, Architecture: {4}, IsOsPlatformWindows: {5})", File, GetOsIndependentFilePath(File), String.Join(", ", oSettings.MetaInfo.FileInfos.Select(Function(oFileInfo) oFileInfo.ZipFilePath).ToArray), Runtime.InteropServices.RuntimeInformation.OSDescription, Runtime.InteropServices.RuntimeInformation.OSArchitecture, Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Windows)))
                    End If


                    ' For an unmatched file, the row's "{TableID}007" field gets an archive path
                    ' built from the row identifier and the file's name and extension, and the row
                    ' is saved.
                    Dim ofn As New clFileName(GetOsIndependentFilePath(File))
                    oRow.SetFieldData($"{oRow.TableID}007", MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oRow.Identifier, ofn.FileName, ofn.Extension)))

                    oRow.Save(oSettings.DataBlock)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Splits the key like SetReferences but only returns the two parts. With exactly three "+",
    ''' LastIndexOf finds the same position as the third IndexOf. The lookup here filters on
    ''' oSettings.OpendataOwner, and a match is turned into a sub key by serializing a 7Q identifier
    ''' built from its 7Q000 value.
    ''' </summary>
    Public Shared Function GetEventKeys(oSettings As clOpenDataSettings, key As String) As Tuple(Of String, String)
        Dim strKeyEventSearch As String = key
        Dim strKeySubEventSearch As String = key

        If key.ToCharArray.Where(Function(ch) ch.Equals("+"c)).Count = 3 Then
            Dim ix = key.LastIndexOf("+"c)
            strKeyEventSearch = key.Substring(0, ix)
            strKeySubEventSearch = key.Substring(ix + 1)

            ' The ending check runs only for a non-empty suffix, so "A+B+C+" returns "A+B+C" and
            ' an empty string without checking.
            If strKeySubEventSearch.Length > 0 Then
                Dim oSQ As New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
                oSQ.Fields.Add("7Q000")
                oSQ.Where.AddSimplePart("7Q813", strKeySubEventSearch)
                oSQ.Where.AddSimplePart("7Q999", oSettings.OpendataOwner)
                oSQ.Where.AddSimplePart("7Q809", False)
                Dim oFiRow = oSQ.GetFirstRowData(oSettings.DataBlock)
                If oFiRow IsNot Nothing Then strKeySubEventSearch = New clRowIdentifier(oFiRow.RawData(0), oSettings.OpendataOwner, "7Q").Serialize
                If strKeyEventSearch.LastIndexOf("+"c) <> strKeyEventSearch.Length - 3 OrElse
                    strKeySubEventSearch.LastIndexOf("+"c) <> strKeySubEventSearch.Length - 3 Then
                    strKeyEventSearch = key
                    strKeySubEventSearch = key
                End If
            End If
        End If

        ' Item1 is the event part and Item2 the subevent part; both equal key when no valid split
        ' applies.
        Return New Tuple(Of String, String)(strKeyEventSearch, strKeySubEventSearch)
    End Function

End Class
