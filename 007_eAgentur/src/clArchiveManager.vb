' Wraps the archiving of a record's events behind one interface that serves two storage models,
' chosen by Settings.DBProps.UseCentralEvents, which most members read again on each call. In the
' old model an archive object (mArchive) holds the event, and a dummy file row mirrors its file
' fields. In the central model an event reference (mEventReference) points at an event that owns
' file rows, one of which is handled as the primary file. Constructors pick the model and throw
' clUsedOldEventModelException for inputs that belong to the other one; properties and the Archive
' overloads then forward to whichever object was set up, and shared helpers resolve related
' records, product lists, file hashes and search conditions for picking an archived file.
Imports mimevel.common.Exceptions
Imports mimevel.interfaces

''' <summary>
''' Which fields are filled depends on the model active at construction: in the old model mArchive
''' is set and mEventReference stays Nothing, in the central model the reverse. Members re-read the
''' setting rather than remembering it, so the setting must not change while an instance is in use,
''' or members reach the field that was never set.
''' </summary>
Public Class clArchiveManager
    ''' <summary>
    ''' Data source passed to every constructor and used for row lookups, new autocounter rows,
    ''' record captions and queries.
    ''' </summary>
    Private mDataBlock As clDataBlock


    ''' <summary>
    ''' Old-model event holder; stays Nothing in the central model.
    ''' </summary>
    Private mArchive As clArchive
    ''' <summary>
    ''' Central-model link between a target record and its event; stays Nothing in the old model.
    ''' Event data is reached through its Event property.
    ''' </summary>
    Private mEventReference As clEventReference
    ''' <summary>
    ''' Row handled as the main document. In the old model it is a row keyed "Dummy" in the FI table
    ''' that only carries values copied to and from mArchive. In the central model it is one of the
    ''' event's files, picked by a constructor or created lazily by the PrimaryFile getter.
    ''' </summary>
    Private mPrimaryFile As clFile

    ''' <summary>
    ''' Cache filled by SubArchives. An empty list counts as not loaded, so a record without
    ''' sub-entries is queried again on each access.
    ''' </summary>
    Private mColSubEvents As New List(Of clArchiveManager)

    ''' <summary>
    ''' Creates an event reference with a new event and no target. This is allowed only in the
    ''' central model; the old model throws.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock)
        mDataBlock = oDataBlock
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Throw New clUsedOldEventModelException("Beim alten Ereignismodell darf kein leeres Ereignis erstellt werden.")
        Else
            mEventReference = clEventReference.CreateNewEventReferenceWithEvent(mDataBlock, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Opens the archive or event that belongs to oIdentifier; the steps taken depend on the model
    ''' and on the identifier's table.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier)
        mDataBlock = oDataBlock
        If Not Settings.DBProps.UseCentralEvents.Value Then
            ' In the old model a 7U row is first resolved to the record it points at. If the row
            ' loads with status enReady, the identifier is rebuilt from its fields 7U805, 7U807
            ' and 7U806; otherwise the 7U identifier is used unchanged.
            If oIdentifier.TableID = "7U" Then
                Dim rowER As clRowData = oDataBlock.GetRow(oIdentifier, False, False)
                If rowER.Status = clRowData.enRowStatus.enReady Then
                    oIdentifier = New clRowIdentifier(rowER.FieldData("7U805", Nothing).ValueString, rowER.FieldData("7U807", Nothing).ValueString, rowER.FieldData("7U806", Nothing).ValueString)
                End If
            End If
            mArchive = New clArchive(oDataBlock, oIdentifier)
            ' The old model has no real file row, so a dummy FI row is created to carry file
            ' values between callers and mArchive.
            mPrimaryFile = New clFile(oDataBlock, New clRowData(New clRowIdentifier("Dummy", xtbl.FI.Table)))
            ' Only for identifiers of the event tables are the archive's file values copied into
            ' the dummy; for other tables the dummy keeps its defaults.
            If oIdentifier.TableID.IsAnyOf(TableMap.EventTables) Then
                Call SetDataToPrimaryFile()
            End If
        Else
            ' The central model refuses identifiers of the old event and document tables and
            ' throws, so no central-model instance is built on them.
            If oIdentifier.TableID.IsAnyOf(TableMap.EventTables) OrElse
               oIdentifier.TableID.IsAnyOf(TableMap.DocumentTables) Then
                Throw New clUsedOldEventModelException("Beim neuen Ereignismodell darf keine alte Ereignistabelle verwendet werden.")
            Else
                ' A 7L identifier is loaded directly as the event reference.
                If oIdentifier.TableID.Equals("7L") Then
                    mEventReference = New clEventReference(oDataBlock, oDataBlock.QueryRow(oIdentifier, False))
                ElseIf oIdentifier.TableID.IsAnyOf({"7K", "7Q"}) Then
                    Dim strEreignisID As String
                    ' For 7K the key itself is taken as the event ID; for 7Q the ID is read from
                    ' field 7Q67K of the row matching the key and owner.
                    If oIdentifier.TableID = "7K" Then
                        strEreignisID = oIdentifier.Key
                    Else
                        strEreignisID = MakeText(mDataBlock.GetDomFirst("7Q67K", New String()() {New String() {"7Q000", oIdentifier.Key}, New String() {"7Q999", oIdentifier.Owner}}))
                    End If
                    ' The first 7L row whose 7L67K equals that event ID becomes the reference. An
                    ' event linked to several targets therefore opens through whichever of its
                    ' references that lookup returns first.
                    Dim strERID As String = MakeText(mDataBlock.GetDomFirst("7L000", New String()() {New String() {"7L67K", strEreignisID}}))
                    mEventReference = New clEventReference(oDataBlock, oDataBlock.GetRow(New clRowIdentifier(strERID, xtbl.ER.Table), False, False))
                Else
                    'create new eventreference with new event and without target
                    mEventReference = clEventReference.CreateNewEventReferenceWithEvent(oDataBlock, oIdentifier)
                End If
                ' Picks the first file not marked obsolete as primary file. If there is none,
                ' mPrimaryFile stays Nothing and the PrimaryFile getter later creates a new FI
                ' row.
                If mEventReference.Event.FileCount > 0 Then
                    If mEventReference.Event.Files.FindAll(Function(oFile) oFile.Obsolete = False).Count > 0 Then
                        mPrimaryFile = mEventReference.Event.Files.FindAll(Function(oFile) oFile.Obsolete = False)(0)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a new archive entry for the given table with no source record. The old model builds
    ''' an archive for the table plus a dummy file; the central model builds a new reference and
    ''' event for the table, refusing old event and document tables.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strTableID As String)
        mDataBlock = oDataBlock
        If Not Settings.DBProps.UseCentralEvents.Value Then
            mArchive = New clArchive(oDataBlock, strTableID)
            mPrimaryFile = New clFile(oDataBlock, New clRowData(New clRowIdentifier("Dummy", xtbl.FI.Table)))
        Else
            If strTableID.IsAnyOf(TableMap.EventTables) OrElse
               strTableID.IsAnyOf(TableMap.DocumentTables) Then
                Throw New clUsedOldEventModelException("Beim neuen Ereignismodell darf keine alte Ereignistabelle verwendet werden.")
            Else
                'create new eventreference with new event and without target
                mEventReference = clEventReference.CreateNewEventReferenceWithEvent(oDataBlock, strTableID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Like the table-only constructor, but with a ready file. In the old model the file replaces
    ''' the dummy primary file. In the central model it is added to the new event's file list while
    ''' mPrimaryFile stays unset, so the PrimaryFile getter creates a further row on first use.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strTableID As String, oFile As clFile)
        mDataBlock = oDataBlock
        If Not Settings.DBProps.UseCentralEvents.Value Then
            mArchive = New clArchive(oDataBlock, strTableID)
            mPrimaryFile = oFile
        Else
            If strTableID.IsAnyOf(TableMap.EventTables) OrElse
               strTableID.IsAnyOf(TableMap.DocumentTables) Then
                Throw New clUsedOldEventModelException("Beim neuen Ereignismodell darf keine alte Ereignistabelle verwendet werden.")
            Else
                'create new eventreference with new event and without target
                mEventReference = clEventReference.CreateNewEventReferenceWithEvent(oDataBlock, strTableID)
                mEventReference.Event.Files.Add(oFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reopens an existing central-model set of reference, event and file. The event behind the
    ''' loaded reference must equal oRiEvent, otherwise a MimevelException is thrown. The primary
    ''' file is looked up among that event's files by oRiPrimaryFile and may be Nothing if GetFile
    ''' finds none.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRiEventRef As clRowIdentifier, oRiEvent As clRowIdentifier, oRiPrimaryFile As clRowIdentifier)
        mDataBlock = oDataBlock
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Throw New clUsedOldEventModelException("Konstruktor mit Eventreferenz, Event und File darf nur im neuen Ereignismodell aufgerufen werden.")
        Else
            mEventReference = New clEventReference(oDataBlock, oDataBlock.QueryRow(oRiEventRef, False))
            If Not (mEventReference.Event.Identifier = oRiEvent) Then
                Throw New MimevelException("EventReferenz mit falschem Ereignis übergeben.")
            End If
            mPrimaryFile = mEventReference.Event.GetFile(oRiPrimaryFile)
        End If
    End Sub

    ''' <summary>
    ''' Old model reads the archive's EventType; central model reads the event's Event field.
    ''' Archive compares this value with "Portalnachricht" and "Beleg" when deciding on inbox
    ''' messages.
    ''' </summary>
    Public Property EventType As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.EventType
            Else
                Return mEventReference.Event.Event
            End If
        End Get
        Set(value As String)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.EventType = value
            Else
                mEventReference.Event.Event = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the archive's Subject or the event's Subject. Archive copies it into the inbox
    ''' message.
    ''' </summary>
    Public Property Subject As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Subject
            Else
                Return mEventReference.Event.Subject
            End If
        End Get
        Set(value As String)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.Subject = value
            Else
                mEventReference.Event.Subject = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps to the archive's WebPublic flag or to the event's Public flag. In the central model it
    ''' gates the inbox message, and new files added by Archive copy it.
    ''' </summary>
    Public Property WebPublic As Boolean
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.WebPublic
            Else
                Return mEventReference.Event.Public
            End If
        End Get
        Set(value As Boolean)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.WebPublic = value
            Else
                mEventReference.Event.Public = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The description is stored as the event's Comment in the central model.
    ''' </summary>
    Public Property Description As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Description
            Else
                Return mEventReference.Event.Comment
            End If
        End Get
        Set(value As String)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.Description = value
            Else
                mEventReference.Event.Comment = value
            End If
        End Set
    End Property

    Public Property Source As clRowIdentifier
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Source
            Else
                Return mEventReference.Event.Source
            End If
        End Get
        Set(value As clRowIdentifier)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.Source = value
            ElseIf value IsNot Nothing AndAlso value.TableID = "7K" Then
                mEventReference.Event.ParentEvent = value.Key
            Else
                mEventReference.Event.Source = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exists only for central events; both the getter and the setter throw in the old model.
    ''' </summary>
    Friend Property ParentID As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Throw New clUsedOldEventModelException("ParentID only in central events possible.")
            Else
                Return mEventReference.Event.ParentEvent
            End If
        End Get
        Set(value As String)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Throw New clUsedOldEventModelException("ParentID only in central events possible.")
            Else
                mEventReference.Event.ParentEvent = value
            End If
        End Set
    End Property

    Public Property MassActionRunID As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.MassActionRunID
            Else
                Return mEventReference.Event.MassRunID
            End If
        End Get
        Set(value As String)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.MassActionRunID = value
            Else
                mEventReference.Event.MassRunID = value
                ' The run ID is also stamped on the primary file, but only if one is already
                ' loaded. The field is read directly so that no new file row is created just for
                ' this.
                If mPrimaryFile IsNot Nothing Then
                    mPrimaryFile.MassRunID = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Old model: the archive ID. Central model: the event key, which the PrimaryFile getter copies
    ''' into the file's EventID on each access.
    ''' </summary>
    Public Property ID As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.ID
            Else
                Return mEventReference.Event.Key
            End If
        End Get
        Set(value As String)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.ID = value
            Else
                mEventReference.Event.Key = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Old model takes the table from the archive configuration; central model takes the event's
    ''' own table ID.
    ''' </summary>
    Public ReadOnly Property TableID As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Config.ArchiveTable.TableID
            Else
                Return mEventReference.Event.TableID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Looks up the TableMap entry for the same table ID that TableID returns.
    ''' </summary>
    Public ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return TableMap(mArchive.Config.ArchiveTable.TableID)
            Else
                Return TableMap(mEventReference.Event.TableID)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read-only owner: the archive's target owner or the event's owner.
    ''' </summary>
    Public ReadOnly Property Owner As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.TargetOwner
            Else
                Return mEventReference.Event.Owner
            End If
        End Get
    End Property


    ''' <summary>
    ''' Sets the key used when naming the stored file: the archive ID in the old model, the primary
    ''' file's key in the central model. The latter goes through the PrimaryFile getter and so
    ''' creates a file row if none exists yet.
    ''' </summary>
    Public Sub SetIdForFilename(strId As String)
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Me.ID = strId
        Else
            Me.PrimaryFile.Key = strId
        End If
    End Sub

    ''' <summary>
    ''' MakeDate converts the stored value to a Date in both models; in the central model the stored
    ''' begin date is nullable.
    ''' </summary>
    Public Property StartDate As Date
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return MakeDate(mArchive.StartDate)
            Else
                Return MakeDate(mEventReference.Event.DateBegin)
            End If
        End Get
        Set(value As Date)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.StartDate = value
            Else
                mEventReference.Event.DateBegin = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same conversion as StartDate, applied to the end date.
    ''' </summary>
    Public Property EndDate As Date
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return MakeDate(mArchive.EndDate)
            Else
                Return MakeDate(mEventReference.Event.DateEnd)
            End If
        End Get
        Set(value As Date)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.EndDate = value
            Else
                mEventReference.Event.DateEnd = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the old model keeps an inbound flag. In the central model the getter returns False and
    ''' the setter does nothing.
    ''' </summary>
    Public Property InBound As Boolean
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Inbound
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.Inbound = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creator taken from the archive or from the event.
    ''' </summary>
    Public ReadOnly Property CreatedBy() As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.CreatedBy
            Else
                Return mEventReference.Event.CreatedBy
            End If
        End Get
    End Property


    ''' <summary>
    ''' A missing creation date in the central model comes back as the default Date value.
    ''' </summary>
    Public ReadOnly Property Created As Date
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Created
            Else
                Return If(mEventReference.Event.Created.HasValue, mEventReference.Event.Created.Value, Nothing)
            End If
        End Get
    End Property

    Public ReadOnly Property Modified As Date
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Modified
            Else
                Return mEventReference.Event.Modified
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the archive's or the reference's target. The old-model setter splits the
    ''' value into the archive's TargetID and TargetOwner.
    ''' </summary>
    Public Property Target As clRowIdentifier
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Target
            Else
                Return mEventReference.Target
            End If
        End Get
        Set(value As clRowIdentifier)
            ' In the central model an empty target is simply set.
            If Not Settings.DBProps.UseCentralEvents.Value Then
                mArchive.TargetID = value.Key
                mArchive.TargetOwner = value.Owner
            ElseIf mEventReference.Target.IsEmpty Then
                'Ziel setzen
                mEventReference.Target = value
            ElseIf value IsNot Nothing AndAlso Not mEventReference.Target.Compare(value) Then
                ' When a different target is given while one is already set, this reference stays
                ' unchanged and the user is asked whether to add a second reference to the same
                ' event. Setting the same target again, or Nothing, does nothing.
                Dim intResultQuest As Integer
                intResultQuest = ShowInfo(Nothing, _T("Schon zu einem Objekt referenziert"), _TF("Zum Ereignis {0} ist schon der Datensatz {1} verknüpft, soll für den Datensatz {2} eine Referenz angelegt werden?", mEventReference.Event.Key, mDataBlock.GetRecordCaption(mEventReference.Target), mDataBlock.GetRecordCaption(value)), Nothing, Nothing, {_T("Ja"), _T("Nein")})
                ' Only ShowInfo result 1000 from the two-button prompt leads to a new reference;
                ' any other result skips it.
                If intResultQuest = 1000 Then
                    'Eventreference anlegen
                    Dim newEventReference As New clEventReference(mDataBlock, mDataBlock.GetNewRowWithAutocounter(xtbl.ER.Table))
                    ' The new reference gets its own autocounter ER row, the chosen target and the
                    ' event key, and is saved at once, independent of any later Archive call.
                    newEventReference.Target = value
                    newEventReference.EreignisID = mEventReference.Event.Key
                    newEventReference.Save()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Archived state of the archive or of the event.
    ''' </summary>
    Public ReadOnly Property Archived As Boolean
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Archived
            Else
                Return mEventReference.Event.Archived
            End If
        End Get
    End Property

    ''' <summary>
    ''' In the central model this is true whenever a reference exists, and every central-model
    ''' constructor sets one.
    ''' </summary>
    Public ReadOnly Property CanArchive() As Boolean
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.CanArchive
            Else
                Return mEventReference IsNot Nothing
            End If
        End Get
    End Property

    Public Property PrimaryFile As clFile
        Get
            ' Created lazily: the central model gets a new FI row from the autocounter; the old
            ' model gets a dummy row that is then filled from mArchive.
            If mPrimaryFile Is Nothing Then
                If Settings.DBProps.UseCentralEvents.Value Then
                    mPrimaryFile = New clFile(mDataBlock, mDataBlock.GetNewRowWithAutocounter(xtbl.FI.Table))
                Else
                    ' mPrimaryFile is assigned before SetDataToPrimaryFile runs, because that
                    ' method reads PrimaryFile again; without the assignment the getter would
                    ' enter itself again without end.
                    mPrimaryFile = New clFile(mDataBlock, New clRowData(New clRowIdentifier("Dummy", xtbl.FI.Table)))
                    Call SetDataToPrimaryFile()

                End If
            End If
            ' Each central-model access re-stamps the file's EventID with the current event key,
            ' so a key set later through ID still reaches the file.
            If Settings.DBProps.UseCentralEvents.Value Then
                mPrimaryFile.EventID = mEventReference.Event.Key
            End If
            Return mPrimaryFile
        End Get
        Friend Set(value As clFile)
            ' Nothing is ignored, so the setter cannot clear the primary file.
            If value IsNot Nothing Then
                mPrimaryFile = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Identifier of the archive row or of the event reference row; Archive returns this value and
    ''' uses it as the inbox message target.
    ''' </summary>
    Public ReadOnly Property Identifier() As clRowIdentifier
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Identifier
            Else
                Return mEventReference.Identifier
            End If
        End Get
    End Property

    Public ReadOnly Property DMSBarCodeKey As String
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.DMSBarCodeKey
            Else

                ' Goes through the PrimaryFile getter and may therefore create a primary file row.
                Return PrimaryFile.DMSBarCodeKey
            End If
        End Get
    End Property

    ''' <summary>
    ''' Old model uses the archive identifier; central model uses the primary file's identifier,
    ''' again through the getter.
    ''' </summary>
    Friend ReadOnly Property DMSBarCodeSourceIdentifier As clRowIdentifier
        Get
            If Not Settings.DBProps.UseCentralEvents.Value Then
                Return mArchive.Identifier
            Else

                Return PrimaryFile.Identifier
            End If
        End Get
    End Property

    Public ReadOnly Property SubArchives() As List(Of clArchiveManager)
        Get
            ' A filled cache is returned as is; sub-entries added in the store after the first
            ' load are not picked up.
            If mColSubEvents.Count > 0 Then
                Return mColSubEvents
            Else
                Dim clSQL As New clSQLQueryNew()
                If Not Settings.DBProps.UseCentralEvents.Value Then
                    ' In the old model only an archived entry has sub-entries: rows of the same
                    ' archive table whose source fields point at this archive, sorted on the
                    ' modified field.
                    If mArchive.Archived Then
                        clSQL.From.Table = TableMap(mArchive.Config.ArchiveTable.TableID)
                        clSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(mArchive.Identifier, mArchive.Config.SourceIDFieldID, mArchive.Config.SourceOwnerFieldID, mArchive.Config.SourceTableFieldID))
                        clSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(mArchive.Config.ModifiedFieldID, False))
                    End If
                ElseIf mEventReference.Event.Row.Status = clRowData.enRowStatus.enReady Then
                    ' In the central model the query runs only once the event row is loaded
                    ' (enReady): rows of table EE whose 7K67K equals this event key, sorted on
                    ' 7K907.
                    clSQL.From.Table = xtbl.EE.Table
                    clSQL.Where.AddSimplePart("7K67K", mEventReference.Event.Key)
                    clSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("7K907", False))
                End If

                ' If neither branch set a table (not archived, or event not loaded) no query runs
                ' and the empty list is returned.
                If clSQL.From.Table IsNot Nothing Then
                    For Each oRow In clSQL.GetRowDataList(mDataBlock)
                        mColSubEvents.Add(New clArchiveManager(mDataBlock, oRow))
                    Next
                End If
                Return mColSubEvents
            End If
        End Get
    End Property


    ''' <summary>
    ''' Old model compares the archive's single DMS type; central model is true if any file of the
    ''' event has that type.
    ''' </summary>
    Public Function CheckFilesForDMSType(strDMSType As String) As Boolean
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Return mArchive.DMSTyp.Equals(strDMSType)
        Else
            Return mEventReference.Event.Files.Find(Function(oFile) oFile.DMSType = strDMSType) IsNot Nothing
        End If
    End Function


    ''' <summary>
    ''' Old model delegates to mArchive.Init; central model does no work and returns the event key.
    ''' </summary>
    Public Function Init() As String
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Return mArchive.Init()
        Else
            Return mEventReference.Event.Key
        End If
    End Function

    ''' <summary>
    ''' Single-file wrapper around the shared array overload.
    ''' </summary>
    Public Shared Function Archive(oDataBlock As clDataBlock, strFN As String, strEvent As String, strSubject As String, strDescription As String, ridTarget As clRowIdentifier, Optional dDate As Date = Nothing, Optional clAdditional As Collection = Nothing, Optional strDMSType As String = Nothing) As clRowIdentifier
        Return Archive(oDataBlock, {strFN}, strEvent, strSubject, strDescription, ridTarget, dDate, clAdditional, strDMSType)
    End Function


    ''' <summary>
    ''' creates a new event and eventreferences for all target files 
    ''' !!! while extracting zugferd documents in clArchivelog.ErechnungReadZugferd existing eventreferences are added to the event as file !!!
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="arrFN"></param>
    ''' <param name="strEvent"></param>
    ''' <param name="strSubject"></param>
    ''' <param name="strDescription"></param>
    ''' <param name="ridTarget"></param>
    ''' <param name="dDate"></param>
    ''' <param name="clAdditional"></param>
    ''' <returns></returns>
    Public Shared Function Archive(oDataBlock As clDataBlock, arrFN() As String, strEvent As String, strSubject As String, strDescription As String, ridTarget As clRowIdentifier, Optional dDate As Date = Nothing, Optional clAdditional As Collection = Nothing, Optional strDMSType As String = Nothing) As clRowIdentifier
        ' The constructor treats ridTarget as the record to open. In the central model any table
        ' other than 7L, 7K and 7Q gets a new event built with ridTarget, and the old event and
        ' document tables throw; in the old model ridTarget is passed to clArchive.
        Dim oArchiveManager = New clArchiveManager(oDataBlock, ridTarget)
        ' The DMS type is set on the primary file before the instance Archive call, which sets it
        ' again from the same argument.
        oArchiveManager.PrimaryFile.DMSType = strDMSType
        Return oArchiveManager.Archive(arrFN, strEvent, strSubject, strDescription, ridTarget, dDate, clAdditional, strDMSType)
    End Function

    ''' <summary>
    ''' Finds a record whose scan code equals strCode and whose scan date is still empty. The old
    ''' model tries each table in TableMap.EventTables in turn, with field IDs from that table's
    ''' archive configuration, and returns the first row of the first table with a match; the
    ''' central model searches the FI table on 7Q804 and 7Q805. Returns Nothing when nothing
    ''' matches.
    ''' </summary>
    Public Shared Function GetRowsForStampScanCode(oDataBlock As clDataBlock, strCode As String) As clRowIdentifier
        If Not Settings.DBProps.UseCentralEvents.Value Then
            For Each tbl As String In TableMap.EventTables
                Dim clArchConfig = clArchive.GetConfig(tbl)
                Dim tEventTable As mdFieldmap.TableMap.Entry = TableMap(tbl)
                Dim clQuery As New clSQLQueryNew()
                clQuery.From.Table = tEventTable
                clQuery.Fields.Add(tEventTable.KeyField)
                clQuery.Fields.Add(tEventTable.OwnerField)
                clQuery.Where.AddSimplePart(New clRowData.clFieldData(clArchConfig.ScanIDFieldID, strCode))
                clQuery.Where.AddSimplePart(New clRowData.clFieldData(clArchConfig.ScanDateFieldID, Nothing), mdPublicEnums.enClause_Operator.Clause_IS)
                Dim oDataTable = oDataBlock.GetDataEngine().GetDataTableFromQuery(clQuery.GetSQL(), True, Nothing, -1)
                ' For a Nothing data table the null-conditional yields Nothing, the comparison is
                ' not True, and the loop moves on to the next table.
                If oDataTable?.Rows.Count > 0 Then
                    Return New clRowData(oDataTable.Rows(0))
                End If
            Next
        Else
            Dim clQuery As New clSQLQueryNew()
            clQuery.From.Table = xtbl.FI.Table
            clQuery.Fields.Add("7Q000")
            clQuery.Fields.Add("7Q999")
            clQuery.Where.AddSimplePart(New clRowData.clFieldData("7Q804", strCode))
            clQuery.Where.AddSimplePart(New clRowData.clFieldData("7Q805", Nothing), mdPublicEnums.enClause_Operator.Clause_IS)
            Dim oDataTable = oDataBlock.GetDataEngine().GetDataTableFromQuery(clQuery.GetSQL(), True, Nothing, -1)
            If oDataTable?.Rows.Count > 0 Then
                Return New clRowData(oDataTable.Rows(0))
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Pushes primary-file data into the event before delegating; the array overload repeats this
    ''' step, so it runs twice on this path.
    ''' </summary>
    Public Function Archive(strFN As String, strEvent As String, strSubject As String, strDescription As String, ridTarget As clRowIdentifier, Optional dDate As Date = Nothing, Optional clAdditional As Collection = Nothing, Optional strDMSType As String = Nothing) As clRowIdentifier
        Call SetDataFromPrimaryFile()
        Return Archive({strFN}, strEvent, strSubject, strDescription, ridTarget, dDate, clAdditional, strDMSType)
    End Function

    ''' <summary>
    ''' creates a new event and eventreferences for all target files 
    ''' !!! while extracting zugferd documents in clArchivelog.ErechnungReadZugferd existing eventreferences are added to the event as file !!!
    ''' </summary>
    ''' <param name="arrFN"></param>
    ''' <param name="strEvent"></param>
    ''' <param name="strSubject"></param>
    ''' <param name="strDescription"></param>
    ''' <param name="ridTarget"></param>
    ''' <param name="dDate"></param>
    ''' <param name="clAdditional"></param>
    ''' <param name="strDMSType"></param>
    ''' <param name="dPublishDate"></param>
    ''' <returns></returns>
    Public Function Archive(arrFN() As String, strEvent As String, strSubject As String, strDescription As String, ridTarget As clRowIdentifier, Optional dDate As Date = Nothing, Optional clAdditional As Collection = Nothing, Optional strDMSType As String = Nothing, Optional dPublishDate As Date? = Nothing) As clRowIdentifier
        ' Sets the DMS type on the primary file (creating one if needed) and pushes primary-file
        ' values into the event before anything else.
        PrimaryFile.DMSType = strDMSType
        Call SetDataFromPrimaryFile()
        If Not Settings.DBProps.UseCentralEvents.Value Then
            ' The old model stores one file per archive entry, so more than one name is rejected.
            ' The target's key and owner are passed separately, with the begin and publish dates
            ' and clAdditional.
            If arrFN.Length > 1 Then
                Throw New clUsedOldEventModelException("Beim alten Ereignismodell darf zum archivieren nur ein Dateiname angegeben werden.")
            Else
                Return mArchive.Archive(arrFN(0), strEvent, strSubject, strDescription, ridTarget.Key, ridTarget.Owner, dDate, dPublishDate, clAdditional)
            End If
        Else
            ' The central model has no place for clAdditional values and throws on a non-empty
            ' collection.
            If clAdditional IsNot Nothing AndAlso clAdditional.Count > 0 Then
                Throw New clUsedOldEventModelException("Beim neuen Ereignismodell dürfen keine Parameter in clAddtional übergeben werden.")
            Else
                mEventReference.Event.Event = strEvent
                mEventReference.Event.Subject = strSubject
                mEventReference.Event.Comment = strDescription
                mEventReference.Target = ridTarget
                ' dDate defaults to Nothing, so the begin date is set only when the caller gave
                ' one; otherwise the publish-date overload called below fills in today.
                If dDate <> Nothing Then
                    mEventReference.Event.DateBegin = dDate
                End If
                If clAdditional IsNot Nothing AndAlso clAdditional.Count > 0 Then
                    Throw New clUsedOldEventModelException("Beim neuen Ereignismodell dürfen keine Parameter in clAddtional übergeben werden.")
                Else
                    ' Empty names in arrFN are skipped.
                    Dim intFnCount As Integer = 0
                    For Each strFN In arrFN
                        If Not IsEmpty(strFN) Then
                            ' A name goes into the primary file only while that file is a new row
                            ' (enPreparedForAdding) with no file name yet; once it is filled,
                            ' later names become new files. For example, {"", "a.pdf", "b.pdf"}
                            ' with a fresh primary file skips "", puts a.pdf into the primary file
                            ' and adds b.pdf as a new file.
                            If intFnCount = 0 AndAlso PrimaryFile.Row.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso IsEmpty(PrimaryFile.File) Then
                                PrimaryFile.File = strFN
                                mEventReference.Event.AddFile(PrimaryFile)
                            Else
                                ' Extra files take the DMS type argument and the event's current
                                ' Public flag.
                                Dim oFile As clFile = mEventReference.Event.AddNewFile()
                                oFile.File = strFN
                                oFile.DMSType = strDMSType
                                oFile.Public = mEventReference.Event.Public
                            End If
                        End If
                    Next
                End If
                ' Saves through the publish-date overload, which also applies the begin-date
                ' default and may create the inbox message.
                Archive(dPublishDate)
                Return mEventReference.Identifier
            End If
        End If
    End Function

    ''' <summary>
    ''' Saves without a publish date; a Nothing argument for dPublishDate binds to the nullable
    ''' overload.
    ''' </summary>
    Public Function Archive(Optional clAdditional As Collection = Nothing) As clRowIdentifier
        Return Archive(Nothing, clAdditional)
    End Function

    ''' <summary>
    ''' Saves with a publish date and no extra values.
    ''' </summary>
    Public Function Archive(dPublishDate As Date?) As clRowIdentifier
        Return Archive(dPublishDate, Nothing)
    End Function

    ''' <summary>
    ''' Main save path. The old model hands the publish date and extra values to mArchive; the
    ''' central model saves the event reference and may post an inbox message.
    ''' </summary>
    Public Function Archive(dPublishDate As Date?, Optional clAdditional As Collection = Nothing) As clRowIdentifier
        Call SetDataFromPrimaryFile()
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Return mArchive.Archive(dPublishDate, clAdditional)
        Else
            If clAdditional IsNot Nothing AndAlso clAdditional.Count > 0 Then
                Throw New clUsedOldEventModelException("Beim neuen Ereignismodell dürfen keine Parameter in clAddtional übergeben werden.")
            Else
                ' The begin date falls back to today when it is missing or holds the default Date.
                If Not mEventReference.Event.DateBegin.HasValue OrElse mEventReference.Event.DateBegin.Value = Nothing Then
                    mEventReference.Event.DateBegin = Date.Today
                End If
                ' Saving comes first; the inbox step below uses Target and Identifier of the saved
                ' reference.
                mEventReference.SaveAll(Nothing, Nothing)
                ' Looks up an inbox recipient for the target; without a non-empty recipient no
                ' message is created.
                Dim rowInbox As clRowIdentifier = clInboxItem.GetInboxRecipient(mDataBlock, Target)
                If rowInbox IsNot Nothing AndAlso Not rowInbox.IsEmpty() Then
                    ' Builds a count over EM rows that match this reference (7J800 to 7J802
                    ' against Identifier) and the recipient (7J803 key, 7J805 table). A message is
                    ' created only when GetBoolFromQuery returns False for that count.
                    Dim skillQH_sql As New clSQLQueryNew(xtbl.EM.Table)
                    skillQH_sql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7J000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                    skillQH_sql.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "7J800", "7J801", "7J802"))
                    skillQH_sql.Where.AddSimplePart("7J803", rowInbox.Key)
                    skillQH_sql.Where.AddSimplePart("7J805", rowInbox.TableID)
                    If Not mDataBlock.DataEngine.GetBoolFromQuery(skillQH_sql, False) Then
                        ' The event must also be web-public and either have the event type
                        ' "Portalnachricht" or a primary file with a file name.
                        If Me.WebPublic Then
                            If mEventReference.Event.Event = "Portalnachricht" OrElse (mPrimaryFile IsNot Nothing AndAlso IsNotEmpty(mPrimaryFile.File)) Then
                                Dim msg As New clInboxItem(mDataBlock)
                                msg.Target = Identifier
                                msg.Recipient = rowInbox
                                msg.Subject = Subject
                                msg.Published = dPublishDate
                                ' "Beleg" events get a deletion date: with
                                ' ArchiveDeleteDocumentAfterDays set to 30, the message is marked
                                ' for deletion today plus 30 days.
                                If mEventReference.Event.Event = "Beleg" Then
                                    msg.Deleted = Date.Today.AddDays(Settings.DBProps.ArchiveDeleteDocumentAfterDays.Value)
                                End If

                                msg.Save()
                            End If
                        End If
                    End If
                End If
                Return mEventReference.Identifier
            End If
        End If
    End Function


    ''' <summary>
    ''' Old model deletes the archive row itself; central model deletes through the event reference.
    ''' </summary>
    Public Sub Delete()
        If Not Settings.DBProps.UseCentralEvents.Value Then
            mDataBlock.GetRow(mArchive.Identifier, False, False).Delete(mDataBlock)
        Else
            mEventReference.Delete()
        End If
    End Sub

    ''' <summary>
    ''' setzen von Eventwerten aus primaryfile
    ''' </summary>
    Private Sub SetDataFromPrimaryFile()
        ' Old model: copies each non-empty primary-file value onto the archive, so blank file
        ' fields do not overwrite stored ones; Inbound is copied as is.
        If Not Settings.DBProps.UseCentralEvents.Value Then
            If mPrimaryFile IsNot Nothing Then
                If Not IsEmpty(mPrimaryFile.ReportID) Then
                    mArchive.ReportID = mPrimaryFile.ReportID
                End If
                If Not IsEmpty(mPrimaryFile.SpoolerID) Then
                    mArchive.SpoolID = mPrimaryFile.SpoolerID
                End If
                If Not IsEmpty(mPrimaryFile.File) Then
                    mArchive.Filename = mPrimaryFile.File
                End If
                If Not IsEmpty(mPrimaryFile.FileHash) Then
                    mArchive.FileHash = mPrimaryFile.FileHash
                End If
                If Not IsEmpty(mPrimaryFile.ScanID) Then
                    mArchive.ScanID = mPrimaryFile.ScanID
                End If
                ' A scan date counts as set only when it is neither the default Date nor
                ' Date.MaxValue.
                If mPrimaryFile.ScanDate <> Nothing AndAlso mPrimaryFile.ScanDate <> Date.MaxValue Then
                    mArchive.ScanDate = mPrimaryFile.ScanDate
                End If
                If Not IsEmpty(mPrimaryFile.DMSType) Then
                    mArchive.DMSTyp = mPrimaryFile.DMSType
                End If
                mArchive.Inbound = mPrimaryFile.Inbound
            End If
        ElseIf mPrimaryFile IsNot Nothing Then
            ' Central model: adds the primary file to the event only if GetFile cannot find it by
            ' identifier, so repeated calls do not add it twice.
            If mEventReference.Event.GetFile(mPrimaryFile.Identifier) Is Nothing Then
                mEventReference.Event.AddFile(mPrimaryFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' setzen von primaryfile mit den werten aus Event
    ''' </summary>
    Private Sub SetDataToPrimaryFile()
        ' Reverse direction, old model only: overwrites the primary file with the archive's
        ' values, empty ones included, except the scan date, which follows the same default and
        ' MaxValue rule.
        If Not Settings.DBProps.UseCentralEvents.Value Then
            PrimaryFile.ReportID = mArchive.ReportID
            PrimaryFile.SpoolerID = mArchive.SpoolID
            PrimaryFile.File = mArchive.Filename
            PrimaryFile.FileHash = mArchive.FileHash
            PrimaryFile.ScanID = mArchive.ScanID
            If MakeDate(mArchive.ScanDate) <> Nothing AndAlso MakeDate(mArchive.ScanDate) <> Date.MaxValue Then
                PrimaryFile.ScanDate = MakeDate(mArchive.ScanDate)
            End If
            PrimaryFile.DMSType = mArchive.DMSTyp
            PrimaryFile.Inbound = mArchive.Inbound
        End If
    End Sub


    ''' <summary>
    ''' Records a file name on the archive entry.
    ''' </summary>
    Public Sub AddFile(strFileName As String)

        ' The old model has one file, so the name replaces the primary file's name.
        If Not Settings.DBProps.UseCentralEvents.Value Then
            PrimaryFile.File = strFileName
        Else
            ' Central model: a missing primary file is created by the getter and takes the name;
            ' an empty primary file, or one with the same name, takes it too; otherwise the name
            ' goes to a new file on the event. If the primary file holds a.pdf, AddFile("a.pdf")
            ' changes nothing and AddFile("b.pdf") adds a second file.
            If mPrimaryFile Is Nothing Then
                PrimaryFile.File = strFileName
            ElseIf IsEmpty(PrimaryFile.File) OrElse PrimaryFile.File = strFileName Then
                PrimaryFile.File = strFileName
            Else
                mEventReference.Event.AddNewFile().File = strFileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attaches a ready file row: it becomes the primary file in the old model and, in the central
    ''' model, when no primary file is set or its name is empty.
    ''' </summary>
    Public Sub AddFile(oFile As clFile)
        If Not Settings.DBProps.UseCentralEvents.Value Then

            mPrimaryFile = oFile
        Else
            ' OrElse stops before PrimaryFile when mPrimaryFile is Nothing, so no empty row is
            ' created only to be replaced by oFile. Otherwise the file is added to the event next
            ' to the primary one.
            If mPrimaryFile Is Nothing OrElse IsEmpty(PrimaryFile.File) Then
                PrimaryFile = oFile
            Else
                mEventReference.Event.AddFile(oFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Caption of the archive's or the reference's target, as given by mDataBlock.GetRecordCaption.
    ''' </summary>
    Public Function GetTargetCaption() As String
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Return mDataBlock.GetRecordCaption(mArchive.Target)
        Else
            Return mDataBlock.GetRecordCaption(mEventReference.Target)
        End If
    End Function

    ''' <summary>
    ''' The old model asks the archive for the name; the central model asks the primary file, going
    ''' through the getter.
    ''' </summary>
    Public Function GetFileName(strSuffix As String, strType As String) As String
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Return mArchive.GetFileName(strSuffix, strType)
        Else
            Return PrimaryFile.GetFileName(strSuffix, strType)
        End If
    End Function

    ''' <summary>
    ''' Old model opens the single archive document. Central model opens through the event, calling
    ''' OpenFile or OpenFiles depending on bAllFiles.
    ''' </summary>
    Public Sub OpenArchiveDocument(Optional bAllFiles As Boolean = False)
        If Not Settings.DBProps.UseCentralEvents.Value Then
            mArchive.OpenArchiveDocument()
        ElseIf bAllFiles Then
            mEventReference.Event.OpenFile(False)
        Else
            mEventReference.Event.OpenFiles(False)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the stored hash of a file row and, for 7Q rows, its size.
    ''' </summary>
    Friend Shared Sub UpdateFileHash(oRow As clRowData)
        Dim strHashSourceFieldID As String = ""
        Dim strHashTargetFieldID As String = ""
        ' Old model on a non-7Q row: source and target fields are the table ID plus 007 and 822,
        ' so table 72 gives 72007 and 72822. The central model accepts only 7Q rows and throws
        ' otherwise; 7Q rows use 7Q801 and 7Q803 in either model.
        If Not Settings.DBProps.UseCentralEvents.Value AndAlso oRow.TableID <> "7Q" Then
            strHashSourceFieldID = oRow.TableID & "007"
            strHashTargetFieldID = oRow.TableID & "822"
        ElseIf oRow.TableID <> "7Q" Then
            Throw New MimevelException("Der Filehash kann bei der Verwendung der zentralen File- und Ereignistabelle nur auf die File-Tabelle berechnet werden")
        Else
            strHashSourceFieldID = "7Q801"
            strHashTargetFieldID = "7Q803"
        End If
        Dim strFileFile = oRow.FieldData(strHashSourceFieldID, Nothing).ValueString
        ' With no file name there is nothing to hash; on 7Q rows the size field 7Q898 is cleared.
        If IsEmpty(strFileFile) Then
            If oRow.TableID = "7Q" Then
                oRow.SetFieldData("7Q898", Nothing)
            End If
            Return
        ElseIf strFileFile.Contains(":") AndAlso
            Not strFileFile.StartsWithAnyOfCI("elodms://", "s3:", String.Format("{0}://", "easydms")) Then
            Return
        End If


        Dim strHashSource, strHashTarget As String
        Dim strPathNew As String
        Dim longFileSize As Long?
        Dim arrValues() As String
        ' FixPath prepares the stored name before hashing; GetFileHashAndSize returns the hash and
        ' a nullable size as a tuple.
        strPathNew = FixPath(strFileFile)
        strHashSource = oRow.FieldData(strHashTargetFieldID, Nothing).ValueString
        Dim tplHashAndSize = GetFileHashAndSize(strPathNew)
        longFileSize = tplHashAndSize.Item2
        strHashTarget = tplHashAndSize.Item1
        ' The stored value is either a plain hash or an earlier change note. Parsing keeps the
        ' text before the first "|" and, if it has a colon, the trimmed text after the first
        ' colon, so "File changed. Old Hash: X | New Hash: Y" yields X.
        arrValues = strHashSource.Split("|"c)
        If arrValues.Length >= 1 AndAlso arrValues(0).Contains(":"c) Then
            strHashSource = arrValues(0)
            arrValues = arrValues(0).Split(":")
            If arrValues.Length > 1 Then
                strHashSource = arrValues(1).Trim
            End If
        End If
        ' Size is written to 7Q898 only for 7Q rows with a size of 0 or more; -1 and Nothing leave
        ' the field unchanged.
        If oRow.TableID = "7Q" AndAlso longFileSize.HasValue Then
            If longFileSize > -1 Then
                oRow.SetFieldData("7Q898", longFileSize)
            End If
        End If

        ' A differing hash is written as a change note holding both values; if the parsed stored
        ' hash equals the current one, nothing is written.
        If strHashSource <> strHashTarget Then

            oRow.SetFieldData(strHashTargetFieldID, "File changed. Old Hash: " & strHashSource & " | New Hash: " & strHashTarget)
        End If
    End Sub

    ''' <summary>
    ''' Relies on mEventReference and so works only in the central model. clArchiveStorage prepares
    ''' the name for this reference, and the result is returned as a temporary file.
    ''' </summary>
    Friend Function PrepareArchiveFilesystemFileName(strFileName As String) As clTemporaryFile
        Return clArchiveStorage.PrepareForAddNewEvent(strFileName, mEventReference.Identifier).AsFile()
    End Function

    ''' <summary>
    ''' Generiert eine Liste von Produkten (als String) für einen bestimmten Target-Datensatz.
    ''' </summary>
    ''' <param name="oDataBlock">Datenquelle (Datenbank) als clDataBlock-Object</param>
    ''' <param name="riTarget">Der Identifier des Target-Objekts als clRowIdentifier-Object</param>
    ''' <returns>Eine Liste mit Strings die Produkte heissen, als generisches List(Of String)</returns>
    Public Shared Function GetProductList(oDataBlock As clDataBlock, riTarget As clRowIdentifier) As List(Of String)

        ' Collects product names for the target: from PR by company key for 2A, from distinct
        ' contract owners otherwise.
        Dim astrProduct As New List(Of String)
        Dim strFilter As String

        ' Wenn der TableID des Targets mit einer der aufgelisteten übereinstimmt, soll keine Produktliste generiert werden.
        ' Sprich: ohne Productlist die Funktion beenden
        If riTarget.TableID.IsAnyOf("50") Then Return astrProduct

        ' Hole die Where-Condition nach Rechte (Rechtemanager) für das Produkt, wird nachher als Zusatzcondition verwendet
        strFilter = RightsManager.GetFilterCondition("21")

        Dim strSQL As String = ""

        ' DSID = DatenSatz IDentifier, also Primary Key vom Target
        Dim strDSID As String = Replace(riTarget.Key, "'", "''")
        ' Key and owner have single quotes doubled because they are placed inside quoted SQL
        ' literals below.
        Dim strDSOwner As String = Replace(riTarget.Owner, "'", "''")

        Dim oDataTable As DataTable
        ' 2A reads product names for that company key without the rights filter. 10, 80 and 20
        ' read distinct contract owners by member number or contract number, with 80 and 20 also
        ' matched on the owner. Any other table returns the empty list before a query runs.
        Select Case riTarget.TableID
            Case "2A"
                strSQL = String.Format("SELECT PR_Produktname FROM Agentur_PR_Produkte WHERE PR_Gesellschaft= '{0}'", strDSID)
            Case Else
                strSQL = "SELECT DISTINCT VT_Owner FROM Agentur_VT_Vertraege WHERE "
                Select Case riTarget.TableID
                    Case "10"
                        strSQL &= "VT_MgNr = '" & strDSID & "'"
                    Case "80"
                        strSQL &= "VT_MgNr = '" & strDSID & "' AND VT_Owner = '" & strDSOwner & "'"
                    Case "20"
                        strSQL &= "VT_VertragsNr = '" & strDSID & "' AND VT_Owner = '" & strDSOwner & "'"
                    Case Else
                        Return astrProduct
                End Select
                ' When the rights manager returns a filter for 21, contract owners are limited to
                ' owners of products that match it.
                If IsNotEmpty(strFilter) Then
                    strSQL &= " AND VT_Owner IN (SELECT PR_Owner FROM Agentur_PR_Produkte WHERE " & clDataEngine.ParseWhereClause(oDataBlock, strFilter) & ")"
                End If
        End Select
        oDataTable = oDataBlock.DataEngine.GetDataTableFromQuery(strSQL, True, Nothing, -1)
        For Each oRow As DataRow In oDataTable.Rows
            astrProduct.Add(MakeText(oRow.Item(0)))
        Next
        ' An 80 target without matching contracts falls back to its own owner as the only product.
        If astrProduct.Count = 0 AndAlso riTarget.TableID.IsAnyOf("80", "21") Then
            astrProduct.Add(riTarget.Owner)
        End If

        Return astrProduct
    End Function

    ''' <summary>
    ''' Ermittelt die Tabelle, in welcher der (Eltern-)Datensatz gespeichert ist. Dies ist wichtig um zu sehen
    ''' wo man suchen muss
    ''' </summary>
    ''' <param name="oDataBlock">Datenquelle (Datenbank) als clDataBlock-Object</param>
    ''' <param name="oIdentifier">Der Identifier des zu suchenden Objekts als clRowIdentifier-Object</param>
    ''' <returns>Eine Liste mit Objekten, als generisches List(Of clRowIdentifier)</returns>
    Public Shared Function GetParentRowIDs(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier) As IEnumerable(Of clRowIdentifier)
        ' Results come from three collections: colTargets for the record or directly linked rows,
        ' dicTargetOwner keyed by table ID for owning records, and colVTTargets for rows found by
        ' GetTableTargets. Dictionary.Add throws on a repeated key, so each case adds distinct
        ' table IDs.
        Dim colTargets As New List(Of clRowIdentifier)
        Dim colVTTargets As New List(Of clRowIdentifier)
        Dim dicTargetOwner As New Dictionary(Of String, clRowIdentifier)

        Select Case oIdentifier.TableID
            ' B0 collects rows of tables 10, 50, 13 and 11 that point back at this B0 key, then
            ' records itself as owner.
            Case "B0"
                For Each strTargetTable As String In {"10", "50", "13", "11"}
                    colVTTargets.AddRange(GetTableTargets(oDataBlock, oIdentifier, strTargetTable))
                Next
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case "10"
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case "50"
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case "13"
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            ' 80 reuses its key as a 10 key with the KU table's default owner.
            Case "80"
                Dim riKU As New clRowIdentifier(oIdentifier.Key, xtbl.KU.Table.DefaultOwner, xtbl.KU.Table)
                dicTargetOwner.Add(riKU.TableID, riKU)
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            ' 20 takes its 10 key from field 20610 of the row; the same key with the 20 row's
            ' owner forms the 80 identifier.
            Case "20"
                Dim oFieldKU As clRowData.clFieldData = oDataBlock.GetRow(oIdentifier, False, False).FieldData("20610", Nothing)
                Dim riKU As New clRowIdentifier(oFieldKU.ValueString, xtbl.KU.Table)
                dicTargetOwner.Add(riKU.TableID, riKU)
                dicTargetOwner.Add("80", New clRowIdentifier(riKU.Key, oIdentifier.Owner, xtbl.BN.Table))
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case "H0"
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case "7L"
                ' 7L adds its event to colTargets, if loaded, and adds the reference's target
                ' keyed by that target's table ID.
                Dim oEventReference As New clEventReference(oDataBlock, oDataBlock.GetRow(oIdentifier, True, False))
                If oEventReference.Event IsNot Nothing Then
                    colTargets.Add(oEventReference.Event.Identifier)
                End If
                dicTargetOwner.Add(oEventReference.Target.TableID, oEventReference.Target)
            Case "7K"
                colTargets.Add(oIdentifier)
            Case "72"
                Dim strKUID As String = oDataBlock.GetRow(oIdentifier, False, False).FieldData("72610", Nothing).ValueString
                ' 72 links to 10 through 72610 when that field is filled, otherwise to B0 through
                ' 726B0.
                If IsEmpty(strKUID) Then
                    Dim riAD As New clRowIdentifier(oDataBlock.GetRow(oIdentifier, False, False).FieldData("726B0", Nothing).ValueString, xtbl.AD.Table)
                    dicTargetOwner.Add(riAD.TableID, riAD)
                Else
                    Dim riKU As New clRowIdentifier(strKUID, xtbl.KU.Table)
                    dicTargetOwner.Add(riKU.TableID, riKU)
                End If
                colTargets.Add(oIdentifier)
            Case "70"
                ' 70 takes its 20 link from 70620. The 10 link comes from 20610 of that 20 row, or
                ' from 70610 when 70620 is empty; an empty 10 identifier is not added.
                Dim riVT As New clRowIdentifier(MakeText(oDataBlock.GetDom("70620", enDOMFunction.DOMFirst, oIdentifier, False)), oIdentifier.Owner, xtbl.VT.Table)
                dicTargetOwner.Add(riVT.TableID, riVT)
                Dim riKU As clRowIdentifier = Nothing
                If IsEmpty(riVT.Key) Then
                    riKU = New clRowIdentifier(MakeText(oDataBlock.GetDom("70610", enDOMFunction.DOMFirst, oIdentifier, False)), xtbl.KU.Table)
                Else
                    riKU = New clRowIdentifier(MakeText(oDataBlock.GetDom("20610", enDOMFunction.DOMFirst, riVT, False)), xtbl.KU.Table)
                End If
                If riKU IsNot Nothing AndAlso Not riKU.IsEmpty() Then
                    dicTargetOwner.Add(riKU.TableID, riKU)
                End If
                colTargets.Add(oIdentifier)
            Case "71"
                ' 71 adds the identifier that GetRowIdentifier returns for the EB table, then
                ' itself.
                Dim riEB As clRowIdentifier = oDataBlock.GetRowIdentifier(xtbl.EB.Table)
                dicTargetOwner.Add(riEB.TableID, riEB)
                colTargets.Add(oIdentifier)
            Case "L0"
                ' L0 adds distinct AG rows joined with AI whose J06H0 equals this owner, then the
                ' L0 row itself.
                Dim clSQL As New clSQLQueryNew()
                clSQL.Fields.AddRange({"J1000", "J1999"})
                clSQL.Distinct = True
                clSQL.From.Table = xtbl.AG.Table
                clSQL.From.AddTable(xtbl.AI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                clSQL.Where.AddSimplePart("J06H0", oIdentifier.Owner)
                For Each drRow As clRowData In clSQL.GetRows(oDataBlock)
                    colTargets.Add(drRow.Identifier)
                Next
                colTargets.Add(oIdentifier)
            Case "S0"
                ' S0 adds all RT rows whose S76S0 equals this key, then the S0 row.
                Dim clSQL As New clSQLQueryNew(xtbl.RT.Table)
                clSQL.Fields.AddRange({"S7000", "S7999", "S76S0"})
                clSQL.Where.AddSimplePart("S76S0", oIdentifier.Key)
                For Each drRow As clRowData In clSQL.GetRows(oDataBlock)
                    colTargets.Add(drRow.Identifier)
                Next
                colTargets.Add(oIdentifier)
            Case "S7"
                ' S7 adds the first RM row joined to the RT row with this key, if any, then the S7
                ' row.
                Dim clSQL As New clSQLQueryNew(xtbl.RT.Table)
                clSQL.From.AddTable(xtbl.RM.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                clSQL.Fields.AddRange({"S0000", "S0999"})
                clSQL.Where.AddSimplePart("S7000", oIdentifier.Key)
                Dim drFirst As clRowData = clSQL.GetFirstRowData(oDataBlock)
                If drFirst IsNot Nothing Then
                    colTargets.Add(drFirst.Identifier)
                End If
                colTargets.Add(oIdentifier)
            Case "2A"
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
                ' 2A records itself and collects rows of table 21 that point at this 2A key.
                colVTTargets.AddRange(GetTableTargets(oDataBlock, oIdentifier, "21"))
            Case "21"
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case "29"
                ' 29 adds the identifier GetRowIdentifier returns for the PR table, plus itself.
                Dim riPR As clRowIdentifier = oDataBlock.GetRowIdentifier(xtbl.PR.Table)
                dicTargetOwner.Add(riPR.TableID, riPR)
                dicTargetOwner.Add(oIdentifier.TableID, oIdentifier)
            Case Else
                colTargets.Add(oIdentifier)
        End Select
        ' If no B0 is known yet, it is derived from the first of 10, 50, 13 and H0 present, using
        ' that table's 6B0 field. An 80 input, for example, added a 10 entry, so B0 comes from
        ' field 106B0 of that record; later checks see B0 already set.
        If Not dicTargetOwner.ContainsKey("B0") AndAlso dicTargetOwner.ContainsKey("10") Then
            dicTargetOwner.Add("B0", New clRowIdentifier(MakeText(oDataBlock.GetDom("106B0", enDOMFunction.DOMFirst, dicTargetOwner("10"), True)), xtbl.AD.Table))
        End If
        If Not dicTargetOwner.ContainsKey("B0") AndAlso dicTargetOwner.ContainsKey("50") Then
            dicTargetOwner.Add("B0", New clRowIdentifier(MakeText(oDataBlock.GetDom("506B0", enDOMFunction.DOMFirst, dicTargetOwner("50"), True)), xtbl.AD.Table))
        End If
        If Not dicTargetOwner.ContainsKey("B0") AndAlso dicTargetOwner.ContainsKey("13") Then
            dicTargetOwner.Add("B0", New clRowIdentifier(MakeText(oDataBlock.GetDom("136B0", enDOMFunction.DOMFirst, dicTargetOwner("13"), True)), xtbl.AD.Table))
        End If
        If Not dicTargetOwner.ContainsKey("B0") AndAlso dicTargetOwner.ContainsKey("H0") Then
            dicTargetOwner.Add("B0", New clRowIdentifier(MakeText(oDataBlock.GetDom("H06B0", enDOMFunction.DOMFirst, dicTargetOwner("H0"), True)), xtbl.AD.Table))
        End If
        ' In the same way, a 21 entry without a 2A gets its 2A from field 2162A.
        If Not dicTargetOwner.ContainsKey("2A") AndAlso dicTargetOwner.ContainsKey("21") Then
            dicTargetOwner.Add("2A", New clRowIdentifier(MakeText(oDataBlock.GetDom("2162A", enDOMFunction.DOMFirst, dicTargetOwner("21"), True)), xtbl.GS.Table))
        End If
        ' Nothing or empty owners, such as a B0 whose lookup found no value, are dropped. The
        ' result lists direct targets first, then owners, then the rows from GetTableTargets.
        For Each riTargetOwner As clRowIdentifier In dicTargetOwner.Values
            If riTargetOwner IsNot Nothing AndAlso Not riTargetOwner.IsEmpty() Then
                colTargets.Add(riTargetOwner)
            End If
        Next
        colTargets.AddRange(colVTTargets)

        Return colTargets
    End Function


    ''' <summary>
    ''' Ermittelt die Liste aller möglichen Targets für die angebene Dokumentart (FO.DMSTyp)
    ''' </summary>
    ''' <param name="oDataBlock">Datenquelle (Datenbank) als clDataBlock-Object</param>
    ''' <param name="oIdentifier">Der Identifier des zu suchenden Objekts als clRowIdentifier-Object</param>
    ''' <returns>Eine Liste mit Objekten, als generisches List(Of clRowIdentifier)</returns>
    Private Shared Function GetTableTargets(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier, strTargetTable As String) As List(Of clRowIdentifier)
        ' Finds rows of strTargetTable that reference the given record.
        Dim tableTargets As New List(Of clRowIdentifier)
        ' The back-reference field ID is the target table, "6" and the source table, so target 10
        ' with source B0 gives 106B0. Only if FieldMap knows that field is the target table
        ' queried; otherwise the list stays empty.
        Dim strFormulartargetSearchField As String = $"{strTargetTable}6{oIdentifier.TableID}"
        Dim clSQL As clSQLQueryNew
        If mdGlobals.FieldMap.ContainsKey(strFormulartargetSearchField) Then
            clSQL = New clSQLQueryNew(TableMap(strTargetTable))
            clSQL.Where.AddSimplePart(strFormulartargetSearchField, oIdentifier.Key)
            clSQL.Fields.Add(TableMap(strTargetTable).KeyField)
            clSQL.Fields.Add(TableMap(strTargetTable).OwnerField)
            For Each drRow In clSQL.GetRowDataList(oDataBlock)
                tableTargets.Add(drRow.Identifier)
            Next
        End If

        Return tableTargets
    End Function

    Public Shared Function GetKUList(oDataBlock As clDataBlock, ri As clRowIdentifier) As List(Of clRowIdentifier)

        Dim colKuIdentifiers As New List(Of clRowIdentifier)

        ' Only B0 identifiers produce results: KU rows joined with AD that match the B0
        ' identifier, narrowed by the rights filter for table 10 when it parses to a non-empty
        ' expression. Other tables return an empty list.
        If ri.TableID = "B0" Then
            Dim clQuery As New clSQLQueryNew(xtbl.KU.Table)
            clQuery.Fields.AddRange({"10000", "10999"})
            clQuery.From.AddTable(xtbl.AD.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            clQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(ri))
            Dim strFilter As String = RightsManager.GetFilterCondition("10")
            If Not String.IsNullOrEmpty(strFilter) Then
                Dim clCon As New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(oDataBlock, strFilter))
                If Not String.IsNullOrEmpty(clCon.Expression) Then
                    clQuery.Where.Parts.Add(clCon)
                End If
            End If
            For Each ro In clQuery.GetRowDataList(oDataBlock)
                colKuIdentifiers.Add(ro.Identifier)
            Next
        End If
        Return colKuIdentifiers
    End Function

    Public Shared Function GetBNList(oDataBlock As clDataBlock, ri As clRowIdentifier) As List(Of clRowIdentifier)
        Dim colBNs As New List(Of clRowIdentifier)
        ' Resolves a record to 80 identifiers. B0 recurses through its KU rows. 10 yields one 80
        ' identifier per product with the 10 key and the product as owner, so key K with products
        ' P1 and P2 gives (K, P1) and (K, P2). 80 is returned as is; other tables give an empty
        ' list.
        If ri.TableID = "B0" Then
            For Each riKU As clRowIdentifier In GetKUList(oDataBlock, ri)
                colBNs.AddRange(GetBNList(oDataBlock, riKU))
            Next
        ElseIf ri.TableID = "10" Then
            Dim astrProduct As List(Of String) = GetProductList(oDataBlock, ri)
            For Each strProduct As String In astrProduct
                colBNs.Add(New clRowIdentifier(ri.Key, strProduct, "80"))
            Next
        ElseIf ri.TableID = "80" Then
            colBNs.Add(ri)
        ElseIf ri.TableID = "20" Then
            colBNs.Add(New clRowIdentifier(CObj(oDataBlock.GetRow(xtbl.VT.Table, False).FieldData("20610", Nothing)), CObj(ri.Owner), "80"))
        Else
            Return colBNs
        End If
        Return colBNs
    End Function
    Public Shared Function GetVTList(oDataBlock As clDataBlock, ri As clRowIdentifier) As List(Of clRowIdentifier)
        Dim colVTs As New List(Of clRowIdentifier)
        ' Walks down to 20 identifiers: B0 through its KU rows, 10 through its 80 entries, 80
        ' through clHolding.GetContracts(True), and 20 returns itself; other tables give an empty
        ' list.
        If ri.TableID = "B0" Then
            For Each riKU As clRowIdentifier In GetKUList(oDataBlock, ri)
                colVTs.AddRange(GetVTList(oDataBlock, riKU))
            Next
        ElseIf ri.TableID = "10" Then
            GetBNList(oDataBlock, ri).ForEach(Sub(oBNIdentifier) colVTs.AddRange(GetVTList(oDataBlock, oBNIdentifier)))
        ElseIf ri.TableID = "80" Then
            Dim objHolding As New clHolding(oDataBlock, ri)

            objHolding.GetContracts(True).ForEach(Sub(oContract) colVTs.Add(oContract.Identifier))
        ElseIf ri.TableID = "20" Then
            colVTs.Add(ri)
        Else
            Return colVTs
        End If
        Return colVTs
    End Function

    Public Shared Function GetPRList(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier) As List(Of clRowIdentifier)
        Dim colTargets As New List(Of clRowIdentifier)
        ' 2A yields one 21 identifier per product name, with the name as both key and owner. 21 is
        ' returned as is. 29 becomes an identifier whose key and owner are both its owner. Other
        ' tables give an empty list.
        Select Case oIdentifier.TableID
            Case "2A"
                For Each strProduct In GetProductList(oDataBlock, oIdentifier)
                    colTargets.Add(New clRowIdentifier(strProduct, strProduct, "21"))
                Next
            Case "21"
                colTargets.Add(oIdentifier)
            Case "29"
                colTargets.Add(New clRowIdentifier(oIdentifier.Owner, oIdentifier.Owner, "29"))
        End Select
        Return colTargets
    End Function

    Public Shared Function GetTFList(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier) As List(Of clRowIdentifier)
        Dim colTargets As New List(Of clRowIdentifier)
        ' 2A goes through GetPRList and recurses for each 21. 21 queries TF joined with PR for
        ' that 21 identifier. 29 returns itself. Other tables give an empty list.
        Select Case oIdentifier.TableID
            Case "2A"
                For Each targetProduct In GetPRList(oDataBlock, oIdentifier)
                    colTargets.AddRange(GetTFList(oDataBlock, targetProduct))
                Next
            Case "21"
                Dim clSQL As New clSQLQueryNew(xtbl.TF.Table)
                clSQL.Fields.AddRange({"29000", "29999"})
                clSQL.From.AddTable(xtbl.PR.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                clSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oIdentifier))
                For Each drRow In clSQL.GetRowDataList(oDataBlock)
                    colTargets.Add(drRow.Identifier)
                Next
            Case "29"
                colTargets.Add(oIdentifier)
        End Select
        Return colTargets
    End Function

    Public Shared Function AskFile(oDataBlock As clDataBlock, riTargets As List(Of clRowIdentifier)) As clRowIdentifier
        ' Turns a list of targets into per-table where clauses, opens the search form with them
        ' and returns the picked row, or Nothing.
        Dim riResult As clRowIdentifier = Nothing
        Dim dicWhereCondition As New Dictionary(Of String, String)
        'Nullfiles anzeigen sobald die Suche durchgeführt wird
        Dim strWhereNullFiles As String = "7Q809,0+7Q801,notempty"

        Dim colwhereParts As New List(Of String)
        If riTargets IsNot Nothing Then
            For Each ridTarget As clRowIdentifier In riTargets
                If ridTarget IsNot Nothing Then
                    ' A 7R target with a key adds a match on 7Q67R in either model.
                    If ridTarget.TableID = "7R" AndAlso IsNotEmpty(ridTarget.Key) Then
                        colwhereParts.Add("7Q67R," & ridTarget.Key)
                    End If
                    If Settings.DBProps.UseCentralEvents.Value Then
                        If IsNotEmpty(ridTarget.Key) Then
                            ' Central model: the file's event (7Q67K) must be among the events of
                            ' 7L references whose target is this identifier. The cases below add
                            ' references of related records, such as those of B0's 10 and 50 rows.
                            colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & ridTarget.Key & "+7L800," & ridTarget.TableID & "+7L802," & ridTarget.Owner & "}")
                            Select Case ridTarget.TableID
                                Case "B0"
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "10000", enDOMFunction.DOMAll, Nothing, "106B0," & ridTarget.Key & "+10999," & ridTarget.Owner, Nothing, True)) & "+7L800,10+7L802," & xtbl.KU.Table.DefaultOwner & "+7L801,notempty}")
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "50000", enDOMFunction.DOMAll, Nothing, "506B0," & ridTarget.Key & "+50999," & ridTarget.Owner, Nothing, True)) & "+7L800,10+7L802," & xtbl.KU.Table.DefaultOwner & "+7L801,notempty}")
                                Case "10"
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "106B0", enDOMFunction.DOMAll, Nothing, "10000," & ridTarget.Key & "+10999," & ridTarget.Owner, Nothing, True)) & "+7L800,B0+7L802," & xtbl.AD.Table.DefaultOwner & "+7L801,notempty}")
                                Case "80"
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & ridTarget.Key & "+7L800,10+7L802," & xtbl.KU.Table.DefaultOwner & "}")
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "20000", enDOMFunction.DOMAll, Nothing, "20610," & ridTarget.Key & "+20999," & ridTarget.Owner, Nothing, True)) & "+7L800,10+7L802," & xtbl.KU.Table.DefaultOwner & "}")
                                Case "20"
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "20610", enDOMFunction.DOMAll, Nothing, "20000," & ridTarget.Key & "+20999," & ridTarget.Owner, Nothing, True)) & "+7L800,10+7L802," & xtbl.KU.Table.DefaultOwner & "}")
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "20610", enDOMFunction.DOMAll, Nothing, "20000," & ridTarget.Key & "+20999," & ridTarget.Owner, Nothing, True)) & "+7L800,80+7L802," & ridTarget.Owner & "}")
                                Case "50"
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "506B0", enDOMFunction.DOMAll, Nothing, "50000," & ridTarget.Key & "+50999," & ridTarget.Owner, Nothing, True)) & "+7L800,B0+7L802," & xtbl.AD.Table.DefaultOwner & "+7L801,notempty}")
                                Case "13"
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & MakeText(clDataEngine.GetDom_int(oDataBlock, "136B0", enDOMFunction.DOMAll, Nothing, "13650," & ridTarget.Key & "+" & ridTarget.Owner & "," & ridTarget.Owner, Nothing, True)) & "+7L800,B0+7L802," & xtbl.AD.Table.DefaultOwner & "+7L801,notempty}")
                                Case "6T"
                                    ' 6T resolves a 20 key from 6T620 and a 10 key from that row's
                                    ' 20610, then accepts references to that 10, 80 and 20.
                                    Dim boxID As String = MakeText(clDataEngine.GetDom_int(oDataBlock, "6T620", enDOMFunction.DOMFirst, Nothing, "6T000," & ridTarget.Key & "+6T999," & ridTarget.Owner, Nothing, True))
                                    Dim kuID As String = MakeText(clDataEngine.GetDom_int(oDataBlock, "20610", enDOMFunction.DOMFirst, Nothing, "20000," & boxID & "+20999," & ridTarget.Owner, Nothing, True))
                                    '10 Vertrag
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & kuID & "+7L800,10+7L802," & xtbl.KU.Table.DefaultOwner & "}")
                                    '80 Holding
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & boxID & "+7L800,80+7L802," & ridTarget.Owner & "}")
                                    '20 Vertragsart
                                    colwhereParts.Add("7Q67K,{DOM,7L67K,DALL,7L801," & boxID & "+7L800,20+7L802," & ridTarget.Owner & "}")
                            End Select
                        End If
                    Else
                        ' Old model: conditions are collected per old document table (72, 70, 71
                        ' and 7A). The elements of one array are ANDed, and arrays in the same
                        ' list are ORed.
                        Dim listColumns As New List(Of String())
                        Dim listAbstimmung As New List(Of String())
                        Dim listGutachten As New List(Of String())
                        Dim listTermine As New List(Of String())
                        If IsNotEmpty(ridTarget.Key) Then
                            Select Case ridTarget.TableID
                                Case "B0"
                                    listColumns.Add(New String() {"726B0," & ridTarget.Key & "+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                    listColumns.Add(New String() {"72610,{DOM,10000,DALL,106B0," & ridTarget.Key & "}+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                    listGutachten.Add(New String() {"71650,{DOM,50000,DALL,506B0," & ridTarget.Key & "}+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                Case "10"
                                    listColumns.Add(New String() {"72610," & ridTarget.Key & "+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                    listColumns.Add(New String() {"726B0,{DOM,106B0,DALL,10000," & ridTarget.Key & "}+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                    'Pos1 Abstimmliste ; Pos2 Abstimmliste
                                    listAbstimmung.Add(New String() {"70610," & ridTarget.Key & "+70007,notempty+70801,0", "(70710," & ridTarget.Owner & "|70710,null|70710,empty)"})
                                    listAbstimmung.Add(New String() {"70620,{DOM,20000,DALL,20610," & ridTarget.Key & "}+70007,notempty+70801,0", "(70710," & ridTarget.Owner & "|70710,null|70710,empty)"})
                                Case "80"
                                    listColumns.Add(New String() {"70620," & ridTarget.Key & "+70007,notempty+70801,0+70999," & ridTarget.Owner})
                                    listAbstimmung.Add(New String() {"70610," & ridTarget.Key & "+70007,notempty+70801,0+70999," & ridTarget.Owner})
                                Case "20"
                                    listAbstimmung.Add(New String() {"70620," & ridTarget.Key & "+70007,notempty+70801,0+70999," & ridTarget.Owner})
                                    listAbstimmung.Add(New String() {"70610,{DOM,20610,DALL,20000," & ridTarget.Key & "+20999," & ridTarget.Owner & "}+70007,notempty+70801,0", "(70710," & xtbl.KU.Table.DefaultOwner & "|70710,null|70710,empty)"})
                                    'Ausgehende Rechnung aus Vertrag
                                    listColumns.Add(New String() {"72610,{DOM,20610,DALL,20000," & ridTarget.Key & "+20999," & ridTarget.Owner & "}+72007,notempty+72801,0+72999," & xtbl.KU.Table.DefaultOwner})
                                Case "50"
                                    listGutachten.Add(New String() {"71650," & ridTarget.Key & "+71007,notempty+71801,0+71999," & ridTarget.Owner})
                                    listColumns.Add(New String() {"726B0,{DOM,506B0,DALL,50000," & ridTarget.Key & "}+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                Case "13"
                                    listTermine.Add(New String() {"7A613," & ridTarget.Key & "+7A007,notempty+7A801,0+7A999," & ridTarget.Owner})
                                    listColumns.Add(New String() {"726B0,{DOM,136B0,DALL,13000," & ridTarget.Key & "}+72007,notempty+72801,0+72999," & ridTarget.Owner})
                                Case "21"
                                    listColumns.Add(New String() {"70999," & ridTarget.Key & "+72007,notempty+72801,0+70999," & ridTarget.Owner})
                                Case "6T", "6S"
                                    Dim strBoxID As String = ""
                                    Dim strKUID As String = ""
                                    Dim strT6610ID As String = ""

                                    If ridTarget.TableID = "6T" Then
                                        strBoxID = MakeText(clDataEngine.GetDom_int(oDataBlock, "6T620", enDOMFunction.DOMFirst, Nothing, "6T000," & ridTarget.Key & "+6T999," & ridTarget.Owner, Nothing, True))
                                        strKUID = MakeText(clDataEngine.GetDom_int(oDataBlock, "20610", enDOMFunction.DOMFirst, Nothing, "20000," & strBoxID & "+20999," & ridTarget.Owner, Nothing, True))
                                        strT6610ID = MakeText(clDataEngine.GetDom_int(oDataBlock, "6T610", enDOMFunction.DOMFirst, Nothing, "6T000," & ridTarget.Key & "+6T999," & ridTarget.Owner, Nothing, True))
                                        'Pos1 Abstimmliste 
                                        listAbstimmung.Add(New String() {"70610," & strKUID & "+70007,notempty+70801,0+70999," & ridTarget.Owner})
                                        'Pos2 Abstimmliste 
                                        listAbstimmung.Add(New String() {"70620," & strBoxID & "+70007,notempty+70801,0+70999," & ridTarget.Owner})
                                        listColumns.Add(New String() {"72610," & strT6610ID & "+72007,notempty+72801,0+72999," & xtbl.KU.Table.DefaultOwner})
                                    Else
                                        strKUID = MakeText(clDataEngine.GetDom_int(oDataBlock, "6S610", enDOMFunction.DOMFirst, Nothing, "6S000," & ridTarget.Key & "+6S999," & ridTarget.Owner, Nothing, True))
                                    End If
                                    listColumns.Add(New String() {"72610," & strKUID & "+72007,notempty+72801,0+72999," & xtbl.KU.Table.DefaultOwner})
                                Case Else
                                    ' In the old model a target of any other table only produces a
                                    ' notice and adds no condition.
                                    ShowInfo(_T("Altes Ereignissystem"), _TF("Im alten Ereignissystem kann nur in den Vorgangsdokumenten nach Dokumenten zum gewünschten Target der Tabelle {0} gesucht werden", _T(TableMap(ridTarget.TableID).FriendlyName)))
                            End Select
                        End If
                        If listColumns.Count > 0 Then
                            ' Each array becomes "( A) AND (B)" from parsed parts, and arrays are
                            ' joined with OR inside outer brackets; two single-element arrays A
                            ' and B give "(( A)) OR (( B))".
                            dicWhereCondition.Add("72", "(" & String.Join(") OR (", listColumns.Select(Function(arrDOM) "( " & String.Join(") AND (", arrDOM.Select(Function(strDOM) clDataEngine.ParseWhereClause(oDataBlock, strDOM)).ToArray()) & ")").ToArray()) & ")")
                        End If
                        If listAbstimmung.Count > 0 Then
                            dicWhereCondition.Add("70", "(" & String.Join(") OR (", listAbstimmung.Select(Function(arrDOM) "( " & String.Join(") AND (", arrDOM.Select(Function(strDOM) clDataEngine.ParseWhereClause(oDataBlock, strDOM)).ToArray()) & ")").ToArray()) & ")")
                        End If
                        If listGutachten.Count > 0 Then
                            dicWhereCondition.Add("71", "(" & String.Join(") OR (", listGutachten.Select(Function(arrDOM) "( " & String.Join(") AND (", arrDOM.Select(Function(strDOM) clDataEngine.ParseWhereClause(oDataBlock, strDOM)).ToArray()) & ")").ToArray()) & ")")
                        End If
                        If listTermine.Count > 0 Then
                            dicWhereCondition.Add("7A", "(" & String.Join(") OR (", listTermine.Select(Function(arrDOM) "( " & String.Join(") AND (", arrDOM.Select(Function(strDOM) clDataEngine.ParseWhereClause(oDataBlock, strDOM)).ToArray()) & ")").ToArray()) & ")")
                        End If
                    End If
                    'alle Scancode für die schon verwendeten Targets
                    If colwhereParts.Count > 0 Then
                        ' Reassigned for each target with all parts collected so far, so the final
                        ' 7Q clause holds every target's parts joined with "|", added with "+" to
                        ' the base condition in strWhereNullFiles.
                        dicWhereCondition("7Q") = clDataEngine.ParseWhereClause(oDataBlock, strWhereNullFiles & "+(" & String.Join("|", colwhereParts.ToArray) & ")")
                    End If
                End If
            Next
        End If
        ' With no clause for any table there is nothing to search; the user sees an error and
        ' Nothing is returned.
        If dicWhereCondition.Count < 1 Then
            ShowError(_T("Keine Tabellen zum durchsuchen gefunden."))
        Else
            ' Keys and values are passed to frmSearch.SearchItem as two parallel arrays taken from
            ' the same dictionary.
            riResult = frmSearch.SearchItem(oDataBlock, dicWhereCondition.Keys.ToArray, _T("Dokument suchen"), True, dicWhereCondition.Values.ToArray)
        End If
        Return riResult
    End Function

    ''' <summary>
    ''' Thrown when a call belongs to the event model that is not the configured one.
    ''' </summary>
    Public Class clUsedOldEventModelException
        Inherits System.Exception

        ''' <summary>
        ''' These texts match literals that the manager throws directly, not through these
        ''' constants, so changing a text means changing both places.
        ''' </summary>
        Public Const mSTR_ERROR_ONLY_ONE_FILE As String = "Beim alten Ereignismodell darf zum archivieren nur ein Dateiname angegeben werden."
        Public Const mSTR_USED_OLD_EVENTTABLE As String = "Beim neuen Ereignismodell darf keine alte Ereignistabelle verwendet werden."
        Public Const mSTR_USED_CLADDITIONAL As String = "Beim neuen Ereignismodell dürfen keine Parameter in clAddtional übergeben werden."
        Public Const mSTR_CONSTRUCTOR_WITHOUT_TARGET As String = "Beim alten Ereignismodell darf kein leeres Ereignis erstellt werden."
        Public Const mSTR_SET_PROPERTY_WITH_VALUE As String = "Beim alten Ereignismodell darf direkt kein Wert für eine Eigenschaft übergeben werden."

        Public Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub

        ''' <summary>
        ''' Only strMessage reaches the base class, with no inner exception.
        ''' </summary>
        Public Sub New(strKey As String, strMessage As String)
            MyBase.New(strMessage, Nothing)
        End Sub

        Public Sub New(strKey As String, strMessage As String, innerException As Exception)
            MyBase.New(strMessage, innerException)
        End Sub

    End Class

End Class
