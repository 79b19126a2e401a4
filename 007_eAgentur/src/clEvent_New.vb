''' <summary>
''' Represents one event row together with its attached file rows, which AfterFill loads into a
''' private list that the other members then open, count, save and delete. The list comes from
''' already-loaded sub-rows with table ID "7Q" when there are any, otherwise from a query on the
''' file table keyed to this event. The Archived flag is set in AfterFill from the row status and is
''' set to True again by every Save and SaveBulk overload before it delegates to the base class. The
''' derived count and type properties read the private list directly. Deleting the event and its
''' files is decided per file by CheckFileReferences.
''' </summary>
Public Class clEvent_New
    Inherits clRowObjectsBase

    Friend Shared ReadOnly cstrListChanged As String = "NewEventListChanged"

#Region "Constructor"
    ''' <summary>
    ''' mColFiles stays Nothing until AfterFill runs, which is why SaveFiles and the count
    ''' properties check for Nothing before using it.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal Datablock As clDataBlock)
        MyBase.New(Datablock)
    End Sub

    Public Sub New(ByVal Datablock As clDataBlock, ByVal oIdentifier As clRowIdentifier)
        MyBase.New(Datablock, oIdentifier)
    End Sub

    Public Sub New(ByVal Datablock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(Datablock, oRow)
    End Sub
#End Region

    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            ' Every FieldID below begins with this same table ID.
            Return "7K"
        End Get
    End Property

#Region "AfterFill"
    ''' <summary>
    ''' False for freshly built objects. AfterFill sets it from the row status, and each save
    ''' overload sets it to True.
    ''' </summary>
    Private mbArchived As Boolean = False

    Public Overrides Sub AfterFill()
        MyBase.AfterFill()
        ' The list is rebuilt on every fill, so any files added before a refill are dropped from
        ' it.
        mColFiles = New List(Of clFile)
        ' Sub-rows already attached to this row are used first, so no query runs. The database is
        ' queried only when no "7Q" sub-row exists, which also happens on every fill of an event
        ' that has no files at all.
        If Row.SubRows.Where(Function(oTestRow) oTestRow.TableID = "7Q").Any Then
            For Each oRow As clRowData In Row.SubRows.Where(Function(oTestRow) oTestRow.TableID = "7Q")
                mColFiles.Add(New clFile(DataBlock, oRow))
            Next
        Else
            Dim qryFile As New clSQLQueryNew(eAgentur.xtbl.FI.Table, enSqlFlags.None)
            With qryFile
                ' Selects only file rows whose "7Q67K" field equals this event's Key and whose
                ' "7Q809" field is False.
                .Where.AddSimplePart("7Q67K", Key)
                .Where.AddSimplePart("7Q809", False)
                For Each oRow As clRowData In .GetRowDataList(DataBlock)
                    mColFiles.Add(New clFile(DataBlock, oRow))
                Next
            End With
        End If

        ' Only a row still prepared for adding counts as not archived. Any other status, such as a
        ' row loaded from the database, gives True.
        mbArchived = Row.Status <> clRowData.enRowStatus.enPreparedForAdding
    End Sub

#End Region

#Region "Data columns"
    <mdColumnStyle.NoColumn>
    <FieldID("7K800")> Public Property [Event] As String

    <mdColumnStyle.NoColumn>
    <FieldID("7K67K")> Public Property ParentEvent As String

    <mdColumnStyle.NoColumn>
    <FieldID("7K801")> Public Property SourceTable As String

    <mdColumnStyle.NoColumn>
    <FieldID("7K802")> Public Property SourceID As String

    <mdColumnStyle.NoColumn>
    <FieldID("7K803")> Public Property SourceOwner As String

    <mdColumnStyle.ColumnStyle("Betreff", "", -1, "")>
    <FieldID("7K804")> Public Property Subject As String

    <mdColumnStyle.ColumnStyle("Bemerkung", "", -1, "")>
    <FieldID("7K805")> Public Property Comment As String

    Private _DateBegin As Date?

    <mdColumnStyle.ColumnStyle("Datum", "", -1, "")>
    <FieldID("7K806")> Public Property DateBegin As Date?
        Get
            ' Nothing is returned unchanged, and only the exact Date.MinValue is replaced. The
            ' replacement is written back to the field, so later reads keep returning the date of
            ' the first read.
            If _DateBegin.HasValue AndAlso _DateBegin.Value = Date.MinValue Then
                'If User will ein Vorgang ohne Datum sichern, aber das Datum trotz allem Eingeben (Leider wird
                'in der Datenbank nicht null zugeordnet, sondern Mindate, weil dort kein Date? benutzt wird, 
                'Aus diesem Grund müssen wir es hier abfangen und auf das heutige Datum setzen
                _DateBegin = Date.Today
            End If
            Return _DateBegin
        End Get
        Set(value As Date?)
            _DateBegin = value
        End Set
    End Property

    <mdColumnStyle.ColumnStyle("End-Datum", "", -1, "")>
    <FieldID("7K807")> Public Property DateEnd As Date?

    <mdColumnStyle.ColumnStyle("Öffentlich", "", -1, "")>
    <FieldID("7K808")> Public Property [Public] As Boolean

    <mdColumnStyle.ColumnStyle("Massenlauf-Nr", "", -1, "")>
    <FieldID("7K809")> Public Property MassRunID As String

    <mdColumnStyle.NoColumn>
    <FieldID("7K903")> Public Property Created As Date?

    <mdColumnStyle.NoColumn>
    <FieldID("7K904")> Public Property CreatedBy As String

    <mdColumnStyle.NoColumn>
    <FieldID("7K907")> Public Property Modified As Date

    <mdColumnStyle.NoColumn>
    <FieldID("7K908")> Public Property ModifiedBy As String

    <FieldID("7K912")>
    <mdColumnStyle.NoColumn> Public Property ExtID As String

#End Region

#Region "Komplexe Eigenschaften"
    <mdColumnStyle.NoColumn>
    Public ReadOnly Property Archived As Boolean
        Get
            Return mbArchived
        End Get
    End Property

#Region "Source"
    <mdColumnStyle.NoColumn>
    Public Property Source As clRowIdentifier
        Get
            ' An empty SourceID yields Nothing even when table and owner are set.
            If String.IsNullOrEmpty(SourceID) Then Return Nothing
            Return New clRowIdentifier(SourceID, SourceOwner, SourceTable)
        End Get
        Set(value As clRowIdentifier)
            ' Clearing all three fields keeps the getter consistent: with SourceID Nothing it
            ' returns Nothing.
            If value Is Nothing Then
                SourceID = Nothing
                SourceTable = Nothing
                SourceOwner = Nothing
            Else
                SourceID = value.Key
                SourceTable = value.TableID
                SourceOwner = value.Owner
            End If
        End Set
    End Property
#End Region

#Region "Files"
    Private mColFiles As List(Of clFile)

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property Files As List(Of clFile)
        Get
            Return mColFiles
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property NewFiles As List(Of clFile)
        Get
            ' Builds a new list on each call, so removing items from the result does not change
            ' Files.
            Return mColFiles.Where(Function(oFile) oFile.Row.Status = clRowData.enRowStatus.enPreparedForAdding).ToList
        End Get
    End Property

    ''' <summary>
    ''' A public event forces the file to be public. A non-public event leaves the file's own flag
    ''' as it is.
    ''' </summary>
    Public Sub AddFile(ByVal oFile As clFile)
        If [Public] Then
            oFile.Public = True
        End If
        ' EventID is set even when the file is already in the list. Contains relies on clFile's
        ' equality to skip duplicates.
        oFile.EventID = Key
        If Not Files.Contains(oFile) Then
            Files.Add(oFile)
        End If
    End Sub
#End Region

#Region "Open File"
    ''' <summary>
    ''' When reporting is requested, every non-obsolete file with a non-empty path whose link fails
    ''' validation is collected, keyed by its serialized identifier, and all of them are shown in a
    ''' single message. Files with an empty path are never reported. Dictionary.Add throws if two
    ''' files serialize to the same identifier.
    ''' </summary>
    Public Sub OpenFiles(Optional ByVal bShowErrorIfNotFound As Boolean = False)
        If bShowErrorIfNotFound Then
            Dim dictUnfoundFiles As New Dictionary(Of String, String)
            Files.Where(Function(oFile As clFile) As Boolean
                            If oFile.Obsolete Then Return False
                            If IsNotEmpty(oFile.File) Then
                                If Not oFile.ValidateFileLink(False) Then
                                    Return True
                                End If
                            End If
                            Return False
                        End Function).ToList.ForEach(Sub(oFile As clFile) dictUnfoundFiles.Add(oFile.Identifier.Serialize, FixPath(oFile.File)))
            ShowErrorForUnfoundFiles(dictUnfoundFiles)
        End If
        ' The link is validated again here, independently of the reporting pass. Every
        ' non-obsolete file that validates is opened, in list order.
        Files.Where(Function(oFile As clFile) As Boolean
                        If oFile.Obsolete Then Return False
                        Return oFile.ValidateFileLink(False)
                    End Function).ToList.ForEach(Sub(oFile As clFile)
                                                     oFile.OpenFile()
                                                 End Sub)
    End Sub

    ''' <summary>
    ''' Reports missing files the same way as OpenFiles, but opens only the first non-obsolete file
    ''' whose link validates. If none validates, nothing is opened.
    ''' </summary>
    Public Sub OpenFile(Optional ByVal bShowErrorIfNotFound As Boolean = False)
        If bShowErrorIfNotFound Then
            Dim dictUnfoundFiles As New Dictionary(Of String, String)
            Files.Where(Function(oFile As clFile) As Boolean
                            If oFile.Obsolete Then Return False
                            If IsNotEmpty(oFile.File) Then
                                If Not oFile.ValidateFileLink(False) Then
                                    Return True
                                End If
                            End If
                            Return False
                        End Function).ToList.ForEach(Sub(oFile As clFile) dictUnfoundFiles.Add(oFile.Identifier.Serialize, FixPath(oFile.File)))
            ShowErrorForUnfoundFiles(dictUnfoundFiles)
        End If
        Dim oFirstFile As clFile = Files.Where(Function(oFile As clFile) As Boolean
                                                   If oFile.Obsolete Then Return False
                                                   Return oFile.ValidateFileLink(False)
                                               End Function).ToList.FirstOrDefault
        If oFirstFile IsNot Nothing Then oFirstFile.OpenFile()
    End Sub

    ''' <summary>
    ''' An empty dictionary shows no message. One entry uses the single-file sentence with the path
    ''' first and the record identifier second. For two or more entries, each becomes its own line,
    ''' and the body therefore starts with a line break.
    ''' </summary>
    Private Sub ShowErrorForUnfoundFiles(ByVal dictUnfoundFiles As Dictionary(Of String, String))
        If dictUnfoundFiles.Count > 0 Then
            If dictUnfoundFiles.Count = 1 Then
                ShowInfo(_T("", Nothing), _TF("Die Datei {0} vom Datensatz {1} konnte nicht gefunden werden.", dictUnfoundFiles.First.Value, dictUnfoundFiles.First.Key))
            Else
                Dim strBody As String = ""
                For Each kvp As KeyValuePair(Of String, String) In dictUnfoundFiles
                    strBody &= vbCrLf & _TF("Datei: {0} (Datensatz: {1})", kvp.Value, kvp.Key)
                Next
                ShowInfo(_T("", Nothing), _TF("Folgende Dateien konnten nicht gefunden werden: {0}", strBody))
            End If
        End If
    End Sub
#End Region

#End Region

#Region "File Handling"
    ''' <summary>
    ''' Passing the new file through AddFile applies the event's Public flag and sets EventID before
    ''' it is returned.
    ''' </summary>
    Public Function AddNewFile() As clFile
        Dim oFile As New clFile(DataBlock, Key)
        AddFile(oFile)
        Return oFile
    End Function

    ''' <summary>
    ''' GetFile returns Nothing when no identifier matches, and List.Remove then returns False and
    ''' leaves the list unchanged. Removing only takes the file out of the list; the stored file row
    ''' is not deleted.
    ''' </summary>
    Public Sub RemoveFile(ByVal oFileIdentifier As clRowIdentifier)
        Dim oFile As clFile = GetFile(oFileIdentifier)
        Files.Remove(oFile)
    End Sub

    Public Sub RemoveFile(ByVal oFile As clFile)
        Files.Remove(oFile)
    End Sub

    ''' <summary>
    ''' Every file in the list is saved, unchanged ones included. Nothing is saved while the list is
    ''' still Nothing, that is, before AfterFill.
    ''' </summary>
    Public Sub SaveFiles(Optional ByVal strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        If mColFiles Is Nothing = False Then
            For Each oFile As clFile In Files
                If oSaveSession IsNot Nothing Then oSaveSession.RootObject = Nothing
                oFile.Save(strUserName, oSaveSession)
            Next
        End If
    End Sub

    Public Sub SaveFiles(ByVal oDatablock As clDataBlock)
        If mColFiles Is Nothing = False Then
            For Each oFile As clFile In Files
                oFile.Save(oDatablock)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Queues each file into the bulk saver instead of saving it immediately.
    ''' </summary>
    Public Sub SaveFilesBulk(ByVal oBulkSaver As clRowObjectsBulk)
        If mColFiles Is Nothing = False Then
            For Each oFile As clFile In Files
                oFile.SaveBulk(oBulkSaver)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the first file whose Identifier equals the given one, or Nothing.
    ''' </summary>
    Public Function GetFile(ByVal oIdentifier As clRowIdentifier) As clFile
        Return Files.Find(Function(oFile As clFile) oFile.Identifier.Equals(oIdentifier))
    End Function

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property FileCount As Integer
        Get
            ' Counts every non-obsolete file, with or without a path. For example, with three
            ' files where one is obsolete and one has no path, FileCount is 2 and
            ' FileWithFilesCount is 1.
            If mColFiles Is Nothing Then Return 0
            'Rufe mColFiles auf, damit Anzahl nicht über Files geladen wird (Performance)
            Return mColFiles.Where(Function(oFile As clFile) As Boolean
                                       Return Not oFile.Obsolete
                                   End Function).Count
        End Get
    End Property

    <mdColumnStyle.ColumnStyle("Anzahl Dateien", "", -1, "")>
    Public ReadOnly Property FileWithFilesCount As Integer
        Get
            If mColFiles Is Nothing Then Return 0
            'Rufe mColFiles auf, damit Anzahl nicht über Files geladen wird (Performance)
            Return mColFiles.Where(Function(oFile As clFile) As Boolean
                                       If oFile.Obsolete Then Return False
                                       Return mdTools.IsNotEmpty(oFile.File)
                                   End Function).Count
        End Get
    End Property

    <mdColumnStyle.ColumnStyle("Dokumenttypen", "", -1, "")>
    Public ReadOnly Property DocTypes As String
        Get
            ' Joins the non-empty DMSType of each non-obsolete file with ", ". Types A and B build
            ' "A, B, ", and the last two characters are cut to give "A, B". Repeated types appear
            ' repeatedly, and no types gives "".
            If mColFiles Is Nothing Then Return ""
            'Rufe mColFiles auf, damit Werte nicht über Files geladen werden (Performance)
            Dim strDocTypes As String = ""
            mColFiles.Where(Function(oFile As clFile) As Boolean
                                If oFile.Obsolete Then Return False
                                Return mdTools.IsNotEmpty(oFile.DMSType)
                            End Function).ToList.ForEach(Sub(oFile As clFile) strDocTypes &= oFile.DMSType & ", ")
            Return If(strDocTypes.Length > 0, strDocTypes.Substring(0, strDocTypes.Length - 2), strDocTypes)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Queries the reference table joined on this event's identifier on every call and wraps each
    ''' row in a new clEventReference.
    ''' </summary>
    Public Function GetReferences() As List(Of clEventReference)
        Dim qry As New clSQLQueryNew(enSqlFlags.None)
        qry.From.Table = eAgentur.xtbl.ER.Table
        qry.Where.AddJoinPart(Identifier, eAgentur.xtbl.ER.Table)
        Return qry.GetRowDataList(DataBlock).ConvertAll(Function(rd) New clEventReference(DataBlock, rd))
    End Function

#Region "Save"
    ''' <summary>
    ''' Each save overload sets the flag before delegating, so Archived is True even if the base
    ''' save then fails.
    ''' </summary>
    Public Overrides Function Save(arrAdditionalFields As IEnumerable) As String
        mbArchived = True
        Return MyBase.Save(arrAdditionalFields)
    End Function
    Public Overrides Function Save(oDataBlock As clDataBlock) As String
        mbArchived = True
        Return MyBase.Save(oDataBlock)
    End Function
    Friend Overrides Function Save(oDataBlock As clDataBlock, Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        mbArchived = True
        Return MyBase.Save(oDataBlock, strUserName, oSaveSession)
    End Function
    Public Overrides Function Save(Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        mbArchived = True
        Return MyBase.Save(strUserName, oSaveSession)
    End Function
    Public Overrides Sub SaveBulk(oBulkSaver As clRowObjectsBulk)
        mbArchived = True
        MyBase.SaveBulk(oBulkSaver)
    End Sub
    ''' <summary>
    ''' For every file that CheckFileReferences accepts, the event row is deleted and then that
    ''' file. The base Delete can therefore run once per accepted file. The event itself is not
    ''' deleted when it has no files or when every file is referenced.
    ''' </summary>
    Public Overrides Sub Delete()
        For Each oFile As clFile In mColFiles
            If CheckFileReferences(oFile) Then
                MyBase.Delete()
                oFile.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same per-file rule as Delete, but both deletions are queued into the bulk saver.
    ''' </summary>
    Public Overrides Sub DeleteBulk(oBulkSaver As clRowObjectsBulk)
        For Each oFile As clFile In mColFiles
            If CheckFileReferences(oFile) Then
                MyBase.DeleteBulk(oBulkSaver)
                oFile.DeleteBulk(oBulkSaver)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Accepts a file only when both its CaseID and its Target are empty. A file tied to a case or
    ''' a target blocks its own deletion and the event deletion that goes with it.
    ''' </summary>
    Private Function CheckFileReferences(ByVal oFile As clFile) As Boolean
        If mdTools.IsNotEmpty(oFile.CaseID) OrElse Not oFile.Target.IsEmpty = True Then
            Return False
        End If
        Return True
    End Function

#End Region

End Class
