' Wraps one row of the file table as a typed object: each property maps to a column through its
' FieldID attribute, and the class adds the handling of the stored file around that row. Instance
' methods locate the stored file and check that it exists, including inside a folder's
' _Archive.7z. They also validate the file link for a UI button, open the file, and download it
' again from the web platform when its hash no longer matches the record. Shared helpers find,
' replace, version and retire the file attached to another record. Each replacement clones the
' current row under a new counter key, marks the old row obsolete, writes the bytes to archive
' storage and saves both rows in one bulk, then removes the matching cache entry so the next
' lookup queries again.
Imports mimevel.common.Exceptions
Imports System.Net
Imports System.IO
Imports eAgentur.Meldewesen
Imports System.Drawing.Imaging
Imports SevenZip
Imports mimevel.common.ExtensionMethods.HashExtension

''' <summary>
''' Row object for the file table; the fields behind the properties are filled from and written back
''' to the underlying row by the base class (see FillRowFromProperties and FillObject in
''' UpdateFileHash).
''' </summary>
Public Class clFile
    Inherits clRowObjectsBase

    Public Const Image = "Image"
    Public Const ImageThumbnail = "ImageThumbnail"
    Public Const ProfileImage = "ProfileImage"
    Public Const ProfileImageThumbnail = "ProfileImageThumbnail"
    ''' <summary>
    ''' Signature and SignatureSample hold the same string, so either name selects the same DMS
    ''' type.
    ''' </summary>
    Public Const Signature = "SignatureSample"
    Public Const SignatureSample = "SignatureSample"

    ''' <summary>
    ''' SetRelatedFile appends this to the DMS type of derived thumbnails, so the type "Image"
    ''' yields "ImageThumbnail" followed by "_WxH", for example "ImageThumbnail_200x150".
    ''' </summary>
    Private Const ThumbnailSuffix As String = "Thumbnail"

    ''' <summary>
    ''' Never returns Nothing: an empty sequence, or one that matches no non-obsolete row, gives a
    ''' new unsaved object keyed with a fresh counter value of the file table.
    ''' </summary>
    Public Shared Function GetFileBySequenceID(DataBlock As clDataBlock, strFileSequence As String) As clFile
        ' A new identifier draws a counter value here, so every call with an empty sequence
        ' consumes one counter number even if the object is never saved.
        If IsEmpty(strFileSequence) Then : Return New clFile(DataBlock, New clRowIdentifier(xtbl.FI.Table.GetCounterValue(DataBlock), xtbl.FI.Table))
        Else
            Dim query = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
            query.Where.AddSimplePart(xtbl.FI.Sequence, strFileSequence)
            ' Obsolete rows are superseded versions (see SetRelatedFile), so only the current
            ' version of a sequence is found.
            query.Where.AddSimplePart(xtbl.FI.Obsolete, False)
            Dim oRow As clRowData = query.GetFirstRowData(DataBlock)
            ' The fallback is the same as for an empty sequence; callers cannot tell a missing row
            ' from a new object except by checking whether the row exists.
            If oRow Is Nothing Then : Return New clFile(DataBlock, New clRowIdentifier(xtbl.FI.Table.GetCounterValue(DataBlock), xtbl.FI.Table))
            Else : Return New clFile(DataBlock, oRow)
            End If
        End If
    End Function

    Public Sub New()
    End Sub

    Public Sub New(Datablock As clDataBlock)
        MyBase.New(Datablock)
    End Sub

    Public Sub New(Datablock As clDataBlock, strEventID As String)
        Call Me.New(Datablock)
        Me.EventID = strEventID
    End Sub

    Public Sub New(Datablock As clDataBlock, oIdentifier As clRowIdentifier)
        MyBase.New(Datablock, oIdentifier)
    End Sub

    Public Sub New(Datablock As clDataBlock, oRow As clRowData)
        MyBase.New(Datablock, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            ' Fixed table ID shared by all instances; DMSBarCodeKey puts it in front of the
            ' sequence number.
            Return "7Q"
        End Get
    End Property

#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _ReportID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._ReportID)>
    Public Property [ReportID]() As String
        Get
            Return _ReportID
        End Get
        Set(value As String)
            _ReportID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _EventID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._EventID)>
    Public Property [EventID]() As String
        Get
            Return _EventID
        End Get
        Set(value As String)
            _EventID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _SpoolerID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._SpoolerID)>
    Public Property [SpoolerID]() As String
        Get
            Return _SpoolerID
        End Get
        Set(value As String)
            _SpoolerID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Designation As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Designation)>
    Public Property [Designation]() As String
        Get
            Return _Designation
        End Get
        Set(value As String)
            _Designation = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _File As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._File)>
    Public Property [File]() As String
        Get
            Return _File
        End Get
        Set(value As String)
            _File = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _FileType As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._FileType)>
    Public Property [FileType]() As String
        Get
            Return _FileType
        End Get
        Set(value As String)
            _FileType = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _FileHash As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._FileHash)>
    Public Property [FileHash]() As String
        Get
            Return _FileHash
        End Get
        Set(value As String)
            _FileHash = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _ScanID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._ScanID)>
    Public Property [ScanID]() As String
        Get
            Return _ScanID
        End Get
        Set(value As String)
            _ScanID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _ScanDate As Date
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._ScanDate)>
    Public Property [ScanDate]() As Date
        Get
            Return _ScanDate
        End Get
        Set(value As Date)
            _ScanDate = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _DMSType As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._DMSType)>
    Public Property [DMSType]() As String
        Get
            Return _DMSType
        End Get
        Set(value As String)
            _DMSType = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _LegalForm As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._LegalForm)>
    Public Property [LegalForm]() As String
        Get
            Return _LegalForm
        End Get
        Set(value As String)
            _LegalForm = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _MassRunID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._MassRunID)>
    Public Property [MassRunID]() As String
        Get
            Return _MassRunID
        End Get
        Set(value As String)
            _MassRunID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Public As Boolean
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Public)>
    Public Property [Public]() As Boolean
        Get
            Return _Public
        End Get
        Set(value As Boolean)
            _Public = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Obsolete As Boolean
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Obsolete)>
    Public Property [Obsolete]() As Boolean
        Get
            Return _Obsolete
        End Get
        Set(value As Boolean)
            _Obsolete = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _CaseID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._CaseID)>
    Public Property [CaseID]() As String
        Get
            Return _CaseID
        End Get
        Set(value As String)
            _CaseID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Inbound As Boolean
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Inbound)>
    Public Property [Inbound]() As Boolean
        Get
            Return _Inbound
        End Get
        Set(value As Boolean)
            _Inbound = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _TargetTable As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._TargetTable)>
    Public Property [TargetTable]() As String
        Get
            Return _TargetTable
        End Get
        Set(value As String)
            _TargetTable = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _TargetID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._TargetID)>
    Public Property [TargetID]() As String
        Get
            Return _TargetID
        End Get
        Set(value As String)
            _TargetID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _TargetOwner As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._TargetOwner)>
    Public Property [TargetOwner]() As String
        Get
            Return _TargetOwner
        End Get
        Set(value As String)
            _TargetOwner = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _DocumentType As Integer?
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._DocumentType)>
    Public Property [DocumentType]() As Integer?
        Get
            Return _DocumentType
        End Get
        Set(value As Integer?)
            _DocumentType = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _DocumentNr As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._DocumentNr)>
    Public Property [DocumentNr]() As String
        Get
            Return _DocumentNr
        End Get
        Set(value As String)
            _DocumentNr = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Transaction As Integer?
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Transaction)>
    Public Property [Transaction]() As Integer?
        Get
            Return _Transaction
        End Get
        Set(value As Integer?)
            _Transaction = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Signed As Boolean
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Signed)>
    Public Property [Signed]() As Boolean
        Get
            Return _Signed
        End Get
        Set(value As Boolean)
            _Signed = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Version As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Version)>
    Public Property [Version]() As String
        Get
            Return _Version
        End Get
        Set(value As String)
            _Version = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _Created As Date?
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._Created)>
    Public Property [Created]() As Date?
        Get
            Return _Created
        End Get
        Set(value As Date?)
            _Created = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _CreatedBy As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._CreatedBy)>
    Public Property [CreatedBy]() As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _SequenceID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    ''' <summary>
    ''' Only this property has a getter with a side effect; the others are plain field wrappers.
    ''' </summary>
    <FieldID(FIFields._SequenceID)>
    Public Property [SequenceID]() As String
        Get
            ' Lazy allocation: the first read of an empty sequence draws a counter value and keeps
            ' it, so merely reading SequenceID (also through DMSBarCodeKey) on a new record
            ' consumes a counter number.
            If String.IsNullOrEmpty(_SequenceID) Then _SequenceID = DataBlock.GetDataEngine().CounterValue(DataBlock, xtbl.FI.Sequence)
            Return _SequenceID
        End Get
        Set(value As String)
            _SequenceID = value
        End Set
    End Property
#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _FileSize As Integer?
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    ''' <summary>
    ''' Mapped to a column like the others, but also carries the NoColumn style.
    ''' </summary>
    <FieldID(FIFields._FileSize)>
    <mdColumnStyle.NoColumn>
    Public Property [FileSize]() As Integer?
        Get
            Return _FileSize
        End Get
        Set(value As Integer?)
            _FileSize = value
        End Set
    End Property

#Disable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    Private _ExtID As String
#Enable Warning BC40053 ' Klassenproperty mit demselben Namen verhindert Überladung.
    <FieldID(FIFields._ExtID)>
    <mdColumnStyle.NoColumn>
    Public Property [ExtID]() As String
        Get
            Return _ExtID
        End Get
        Set(value As String)
            _ExtID = value
        End Set
    End Property


    ''' <summary>
    ''' Built as table ID, sequence, "+", owner; with sequence "123" and owner "ABC" this gives
    ''' "7Q123+ABC". Reading it may assign a sequence, as described for SequenceID.
    ''' </summary>
    Public ReadOnly Property DMSBarCodeKey As String
        Get
            Return Me.TableID + Me.SequenceID + "+" + Me.Owner
        End Get
    End Property

    ''' <summary>
    ''' Joins Designation and FileType with a dot, for example "ProfileImage_1" and "png" give
    ''' "ProfileImage_1.png"; an empty FileType still leaves the trailing dot.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return Designation + "." + FileType
        End Get
    End Property

    ''' <summary>
    ''' Builds the final storage file name from this row's key, with the caller's suffix and
    ''' extension.
    ''' </summary>
    Public Function GetFileName(strSuffix As String, strExtension As String) As String
        ' A new object without a key takes one from the counter here, so the storage name and the
        ' later saved row share the same key.
        If mdTools.IsEmpty(Me.Key) Then Me.Key = DataBlock.GetDataEngine().CounterValue(DataBlock, xtbl.FI.TableID)
        ' The owner used is the table's default owner, not this object's Owner, so the storage
        ' name depends only on the key, suffix and extension.
        Return clArchiveStorage.FormatFinalStorageFileName(New clRowIdentifier(Me.Key, xtbl.FI.Table.DefaultOwner, xtbl.FI.TableID), strSuffix, strExtension)
    End Function

    ''' <summary>
    ''' Exposes the three Target columns as one identifier pointing at the record this file belongs
    ''' to.
    ''' </summary>
    Public Property Target As clRowIdentifier
        Get
            ' An empty TargetTable means no target and yields an empty identifier, even if
            ' TargetID or TargetOwner hold values.
            If mdTools.IsEmpty(Me.TargetTable) Then : Return New clRowIdentifier
            Else : Return New clRowIdentifier(Me.TargetID, Me.TargetOwner, Me.TargetTable)
            End If
        End Get
        Set(value As clRowIdentifier)
            ' Assigning Nothing leaves the current target unchanged; it does not clear the three
            ' columns.
            If (value IsNot Nothing) Then
                If Not mdTools.IsValidIdentifier(value) Then
                    Throw New MimevelException("Kein gültiger Identifier übergeben.")
                End If

                Me.TargetID = value.Key
                Me.TargetTable = value.TableID
                Me.TargetOwner = value.Owner
            End If

        End Set
    End Property
    ''' <summary>
    ''' The hash is refreshed before every save, so FileHash always reflects the File path at save
    ''' time.
    ''' </summary>
    Public Overrides Function Save(Optional ByVal strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        UpdateFileHash()
        Return MyBase.Save(strUserName, oSaveSession)
    End Function
    ''' <summary>
    ''' Updates the FI_File_Hash field
    ''' </summary>
    Public Sub UpdateFileHash()
        ' The order matters: properties are copied into the row first so the archive manager sees
        ' the current File, and the row is read back afterwards so the FileHash property picks up
        ' the new value.
        FillRowFromProperties()
        clArchiveManager.UpdateFileHash(Row)
        FillObject()
    End Sub

    ''' <summary>
    ''' Hashes the file at the stored path as it is; unlike CheckFile it does not run the path
    ''' through FixPath first.
    ''' </summary>
    Public Function CalcFileHash() As String
        Return mdGlobals.GetFileHash(Me.File)
    End Function

    ''' <summary>
    ''' Reads the bytes straight from the stored path on every call; GetCachedBytes adds a local
    ''' copy in front of this.
    ''' </summary>
    Public Function GetBytes() As Byte()
        Return mdGlobals.ReadAllBytes(Me.File)
    End Function

    ''' <summary>
    ''' The cache path includes the record's web ID and the File value, so changing File leads to a
    ''' fresh entry instead of serving the old bytes. The entry is tagged with the file table ID and
    ''' lives for the FileData duration.
    ''' </summary>
    Public Function GetCachedBytes() As Byte()
        ' Make sure that a local ArchiveFile object version exists
        Dim temporaryFile As mdTools.clTemporaryFile = DataBlock.Cache.GetCacheEntryOrCreate(Of mdTools.clTemporaryFile)(
            clCache.BuildCachePath("file_data", Identifier.WebFullID, File),
            {xtbl.FI.TableID},
            clCache.clCacheDurations.FileData,
            Function()
                ' Runs only on a cache miss: the bytes are read once through GetBytes and written
                ' to a temporary file that carries the record's file type as extension.
                Dim tempFile = New mdTools.clTemporaryFile(Me.FileType, True)
                clArchiveStorage.WriteAllBytes(tempFile.Path, GetBytes())
                Return tempFile
            End Function
        )

        ' Read cached file
        Return clArchiveStorage.ReadAllBytes(temporaryFile.Path)
    End Function

    ''' <summary>
    ''' Returns the resulting archive path
    ''' </summary>
    Public Function GetResultingArchive(strFileName) As String
        ' Splits the given name into name and extension and uses the name part as suffix;
        ' "Image_X.png" becomes suffix "Image_X" and extension "png" in GetFileName, and the
        ' result is turned into an archive path.
        Dim oFileName As New clFileName
        oFileName.SplitUp(MakeText(strFileName))
        Return MakeArchivePath(Me.GetFileName(oFileName.FileName, oFileName.Extension))
    End Function

    ''' <summary>
    ''' Checks for archive file
    ''' </summary>
    Public Function CheckFile(Optional bVerifyHash As Boolean = False) As Boolean
        ' Returns True only when the file is found, either directly or inside the folder's
        ' _Archive.7z; an empty File counts as missing.
        If mdTools.IsEmpty(Me.File) Then Return False

        ' FixPath resolves the stored value to an absolute name; an empty result is treated as
        ' missing.
        Dim strAbsoluteFilename = mdTools.FixPath(Me.File)
        If mdTools.IsEmpty(strAbsoluteFilename) Then Return False

        Dim strPath As String = clArchiveStoragePath.GetDirectoryName(strAbsoluteFilename)


        ' Paths beginning with the %Archivepath% placeholder (any case) skip the directory check,
        ' because their folder may not exist locally yet.
        If Not File.StartsWithCI("%Archivepath%") AndAlso Not clArchiveStorage.DirExists(strPath) Then Return False

        If clArchiveStorage.Exists(strAbsoluteFilename) Then
            If Not bVerifyHash Then Return True
            ' With verification the stored hash is compared case-insensitively, so a file whose
            ' content changed reports False even though it exists.
            Return mdGlobals.GetFileHash(strAbsoluteFilename).EqualsCI(Me.FileHash)
        Else
            ' Fallback for files packed into the per-folder 7z archive next to where the file
            ' would be.
            Dim archive7zFile As String = Path.GetDirectoryName(strAbsoluteFilename) + "\" + "_Archive.7z"
            If IO.File.Exists(archive7zFile) Then
                Try
                    ' Only the presence of the name in the archive is checked; the hash is not
                    ' verified in this case, even with bVerifyHash set.
                    Using oArchive As Archive = Archive.Open(archive7zFile, True)
                        Dim strFileNameOnly = Path.GetFileName(strAbsoluteFilename)
                        If oArchive.ContainsFile(strFileNameOnly) Then
                            Return True
                        End If
                    End Using
                Catch ex As Exception
                    ' A corrupt or unreadable archive is logged and then counts as missing, so
                    ' CheckFile does not throw for archive errors.
                    LogException("SevenZip Archive Extraction. Archive=" + archive7zFile + " filename=" + strAbsoluteFilename, ex)
                End Try
            End If

            ' Reached when the archive is absent, lacks the file, or failed to open.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Overload for forms: the validation result switches the given control's Enabled state.
    ''' </summary>
    Public Function ValidateFileLink(bFormDirty As Boolean, btnShowFile As Windows.Forms.Control, Optional oResult As clControlValidatorResult = Nothing) As Boolean
        Return Me.ValidateFileLink(bFormDirty, Sub(bEnabled As Boolean) btnShowFile.Enabled = bEnabled, oResult)
    End Function

    ''' <summary>
    ''' Overload without a control; the enable callback does nothing.
    ''' </summary>
    Public Function ValidateFileLink(bFormDirty As Boolean, Optional oResult As clControlValidatorResult = Nothing) As Boolean
        Return Me.ValidateFileLink(bFormDirty, Sub(bEnabled) Nop(), oResult)
    End Function

    ''' <summary>
    ''' Fills oResult (or a new one) and calls oSetEnabled exactly once, with True only when the
    ''' file can be shown. Returns True for OK or Info results and False for warnings.
    ''' </summary>
    Public Function ValidateFileLink(bFormDirty As Boolean, oSetEnabled As Action(Of Boolean), Optional oResult As clControlValidatorResult = Nothing) As Boolean
        If oResult Is Nothing Then oResult = New clControlValidatorResult
        ' An empty path is a warning, not an error, so the return value is False and the button
        ' stays disabled.
        If IsEmpty(Me.File) Then
            oResult.Result = clControlValidatorResult.enValidationResult.enWarn
            oResult.Message = _TF("Der Dateipfad ist leer!")
            oSetEnabled(False)
        ElseIf IsOneOf(Me.File, "", clArchive.cstrFilenameEMail) Then
            oResult.Result = clControlValidatorResult.enValidationResult.enOK
            oResult.Message = ""
            oSetEnabled(False)
        Else
            ' CheckFile runs without hash verification here; a present but changed file still
            ' validates as OK.
            If Me.CheckFile() Then
                oResult.Result = clControlValidatorResult.enValidationResult.enOK
                oResult.Message = ""
                oSetEnabled(True)
            Else
                Dim strPath As String = Nothing
                ' When the file is missing locally, a successful call to the web document download
                ' turns the result into Info instead of a warning.
                If mdEService.DownloadWebDocument(Me.DataBlock, Me.Identifier, strPath, Nothing) Then
                    ' Datei lokal nicht vorhanden, aber Download ist möglich
                    oResult.Result = clControlValidatorResult.enValidationResult.enInfo
                    oResult.Message = _TF("Die Datei '{0}' ist lokal nicht vorhanden, kann jedoch zum Anzeigen von der Web-Plattform heruntergeladen werden.", FixPath(Me.File))
                    ' Showing the file needs the record to exist in the database and the form to
                    ' have no unsaved changes, because OpenFile reads the row by its identifier.
                    oSetEnabled(Me.DataBlock.DataEngine.CheckIDExists(Me.Identifier) AndAlso Not bFormDirty)
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                    oResult.Message = _TF("Die Datei '{0}' existiert nicht!", FixPath(Me.File))
                    oSetEnabled(False)
                End If
            End If
        End If
        ' Info counts as success, so a file that can only be downloaded still passes validation.
        Return IsOneOf(oResult.Result, clControlValidatorResult.enValidationResult.enOK, clControlValidatorResult.enValidationResult.enInfo)
    End Function

    ''' <summary>
    ''' Resolves the archive path, makes the file available locally, then shows it. The order is:
    ''' event handlers, URL check, directory check, 7z extraction, web download, hash check, and
    ''' finally display.
    ''' </summary>
    Public Sub OpenFile()
        ' Read before any changes; its ReplicationDate and key decide further down whether a
        ' download from the web platform is attempted.
        Dim oRow As clRowData = DataBlock.GetRow(Identifier)
        Dim oArgs As New clOpenArchiveDocumentEventArgs(Me.File)
        ' Handlers receive the stored path in the event args and may cancel, or change the path
        ' that is opened below.
        DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enOpenArchiveDocument, Me, oArgs)
        If oArgs.Cancel Then Exit Sub

        ' An empty path from the handlers ends the method without any message.
        Dim strArchivePathName As String = oArgs.ArchivePath
        If Not String.IsNullOrEmpty(strArchivePathName) Then
            Dim strFullFilePath = FixPath(strArchivePathName)
            ' HTTP(S) documents are checked with a HEAD request and shown directly by URL.
            If strArchivePathName.StartsWithCI("http://") OrElse strArchivePathName.StartsWithCI("https://") Then
                Try
                    Dim request As HttpWebRequest = mdEService.CreateHttpWebRequest(strArchivePathName)
                    request.Method = "HEAD"
                    Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    If response.StatusCode = HttpStatusCode.OK Then
                        ' http document exists
                        ShowFile(strArchivePathName)
                    End If
                    ' Once the request completes without an exception the method ends, whatever
                    ' the status code; only a non-OK status skips ShowFile.
                    Exit Sub
                Catch ex As Exception
                    ' A failed request is swallowed and the URL continues through the local file
                    ' handling below.
                    SilentlyIgnoreException(ex)
                End Try
            End If

            ' change: if parent folder does not exists show warning: archiv currently not available
            ' download only may work, if we have a product login
            Dim strDirectoryName As String = clArchiveStoragePath.GetDirectoryName(strFullFilePath)
            ' Remembered because it decides both the directory check and whether a web download is
            ' allowed.
            Dim hasArchivepath = strArchivePathName.StartsWithCI("%Archivepath%")
            ' An unreachable folder (for example an offline network share) stops here, unless the
            ' path uses the archive placeholder, whose folder may be created later.
            If Not hasArchivepath AndAlso Not clArchiveStorage.DirExists(strDirectoryName) Then
                ShowError(_TF("Das Verzeichnis ""{0}"" ist von Ihrem System derzeit nicht erreichbar!", strDirectoryName))
                Exit Sub
            End If

            ' Extraction and download are only tried for missing files on a real filesystem
            ' provider; other providers go straight to the final existence check.
            If Not clArchiveStorage.Exists(strFullFilePath) AndAlso clArchiveStorage.GetArchiveStorageProvider(strFullFilePath).IsRealFilesystem Then
                ' Same per-folder archive name as in CheckFile.
                Dim archive7zFile As String = Path.GetDirectoryName(strFullFilePath) + "\" + "_Archive.7z"
                If IO.File.Exists(archive7zFile) Then
                    Try
                        Using oArchive = Archive.Open(archive7zFile, True)
                            Dim strFileNameOnly = IO.Path.GetFileName(strFullFilePath)
                            If oArchive.ContainsFile(strFileNameOnly) Then
                                Dim fileData As Byte() =
                                oArchive.Files(strFileNameOnly).Read()
                                Try
                                    ' The extracted bytes are written back to the original
                                    ' location, so later calls find the file directly.
                                    IO.File.WriteAllBytes(strFullFilePath, fileData)
                                Catch ex As Exception
                                    ' maybe access denied to some directories use %TEMP% directory
                                    TraceWarn("Could not create archive file original destination " + strFullFilePath + ". Trying temporary path")
                                    ' If the original location cannot be written, a temporary file
                                    ' with the same extension is used instead.
                                    Dim tempFile = GetTemporaryFileName(Path.GetExtension(strFullFilePath)).BuildUp()
                                    Try
                                        IO.File.WriteAllBytes(tempFile, fileData)
                                        ' From here on the temporary copy is what gets
                                        ' hash-checked and shown.
                                        strFullFilePath = tempFile
                                    Catch ex2 As Exception
                                        ShowError(ex2, _TF("Die Datei ""{0}"" konnte nicht erstellt werden!", strFullFilePath))
                                    End Try
                                End Try
                            End If
                        End Using
                    Catch ex As Exception
                        LogException("SevenZip Archive Extraction. Archive=" + archive7zFile + " filename=" + strFullFilePath, ex)
                        ShowError(_TF("Die Datei ""{0}"" konnte aufgrund eines Fehler nicht aus dem Archiv {1} entpackt werden!", strArchivePathName, archive7zFile))
                    End Try
                End If

                ' Still missing after extraction: only files under the archive placeholder whose
                ' row has been replicated can be fetched from the web platform.
                If Not clArchiveStorage.Exists(strFullFilePath) Then
                    ' A ReplicationDate above Date.MinValue means the row has been replicated;
                    ' otherwise no web copy is expected.
                    If hasArchivepath AndAlso oRow.ReplicationDate > Date.MinValue Then
                        ' The target directory is created first so the download has somewhere to
                        ' write.
                        If CheckPath(strDirectoryName, True) Then
                            If Not mdEService.DownloadWebDocument(DataBlock, oRow.Key, oRow.Owner, oRow.TableID, strFullFilePath) Then
                                ShowError(_TF("Die Datei ""{0}"" konnte nicht heruntergeladen werden!", strArchivePathName))
                            End If
                        Else
                            ShowError(_TF("Der Pfad ""{0}"" konnte nicht erstellt werden!", strDirectoryName))
                        End If
                    Else
                        ShowError(_TF("Die Datei ""{0}"" existiert nicht", strArchivePathName))
                    End If
                End If
            End If

            'file exists. check hash first:
            If clArchiveStorage.Exists(strFullFilePath) Then
                ' Paths starting with "s3" (any case) skip the hash comparison entirely.
                Dim webSchemeUsed = strFullFilePath.StartsWithCI("s3")
                If Not webSchemeUsed Then
                    ' Computed on the local copy, so for a large file this read happens on every
                    ' open.
                    Dim hash_local_file As String = mdGlobals.GetFileHash(strFullFilePath)

                    ' Only a non-empty stored hash that differs triggers a refresh; a stored value
                    ' containing "Old Hash:" is never compared.
                    If IsNotEmpty(Me.FileHash) AndAlso Not hash_local_file.EqualsCI(Me.FileHash) _
            AndAlso Not Me.FileHash.Contains("Old Hash:") Then
                        TraceInfo("File hashes of local file vs file hash from record do not match => downloading again. Hash(file)=" + hash_local_file + " FI_FileHash=" + Me.FileHash)
                        'rename the local file because the hashes not matching:
                        Dim strFileOldHash As String = Path.GetDirectoryName(strFullFilePath) + "\" +
                        Path.GetFileNameWithoutExtension(strFullFilePath) + "_" + hash_local_file + Path.GetExtension(strFullFilePath)

                        ' These scheme checks are case-sensitive, unlike the other prefix checks
                        ' here; for the two DMS URL schemes no rename or download happens, at most
                        ' a hint is shown.
                        If strFullFilePath.StartsWith("elodms://") Then
                            If Row.ReplicationDate > Date.MinValue AndAlso mdEService.CheckProductLogin(Settings.UID) Then
                                ShowHint(_T(""))
                            End If
                        ElseIf strFullFilePath.StartsWith("easydms://") Then
                            If Row.ReplicationDate > Date.MinValue AndAlso mdEService.CheckProductLogin(Settings.UID) Then
                                ShowHint(_T(""))
                            End If
                        Else

                            ' The mismatching file is kept under a name carrying its own hash;
                            ' "C:\A\doc.pdf" with local hash "ab12" becomes "C:\A\doc_ab12.pdf",
                            ' which frees the original name for the download.
                            TryRename(strFullFilePath, strFileOldHash)
                            'try to download the new file from Web-Plattform
                            Using callback As New clProgressCallback(1)
                                ' Downloads the record's version to the original path; its result
                                ' is not checked, so the file shown next is whatever now exists at
                                ' that path.
                                mdEService.DownloadWebDocument(DataBlock, Identifier.Key, Identifier.Owner, Identifier.TableID, strFullFilePath, callback)
                            End Using
                        End If

                    End If
                End If
                ' Shown even when the hash refresh ran, so the user always sees something once the
                ' file exists.
                ShowFile(strFullFilePath)
            Else
                ' Also reached after a failed extraction or download above, so the user may see
                ' this message in addition to the earlier error.
                ShowError(_TF("Die Datei ""{0}"" konnte nicht gefunden werden!", strFullFilePath))
            End If
        End If
    End Sub

#Region "Hilfsfunktionen"
    ''' <summary>
    ''' Returns the current file of the given DMS type attached to riTarget, or Nothing. Both
    ''' arguments are checked first and throw ArgumentException when invalid or empty.
    ''' </summary>
    Public Shared Function GetRelatedFile(oDataBlock As clDataBlock, riTarget As clRowIdentifier, strDMSType As String, Optional arrPossibleExtensions As String() = Nothing) As clFile
        If riTarget Is Nothing OrElse Not mdTools.IsValidIdentifier(riTarget) Then _
       Throw New ArgumentException("riTarget is not a valid clRowIdentifier")
        If IsEmpty(strDMSType) Then _
       Throw New ArgumentException("strDMSType cannot be empty")

        ' The cached result is keyed by the target's web ID and the DMS type only; SetRelatedFile
        ' removes this same key after writing.
        Dim row As clRowData = oDataBlock.Cache.GetCacheEntryOrCreate(Of clRowData)(
        clCache.BuildCachePath("related_file", riTarget.WebFullID, strDMSType),
        {xtbl.FI.TableID},
        clCache.clCacheDurations.RelatedFile,
        Function()
            Dim query = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
            query.Where.AddSimplePart(xtbl.FI.DMSType, strDMSType)
            ' Matches the target's key, owner and table against the three Target columns.
            query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, xtbl.FI.TargetID, xtbl.FI.TargetOwner, xtbl.FI.TargetTable))
            query.Where.AddSimplePart(xtbl.FI.Obsolete, False)
            ' Rows tied to an event or a case are excluded, so only files attached directly to the
            ' record qualify.
            query.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.FI.EventID))
            query.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.FI.CaseID))

            ' The optional extension list narrows the search to the listed DataType values;
            ' Nothing or an empty array applies no filter.
            If arrPossibleExtensions IsNot Nothing AndAlso arrPossibleExtensions.Length > 0 Then
                query.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.FI.DataType, arrPossibleExtensions))
            End If
            ' Sorted on ScanDate so that the first row taken below is chosen by scan date when
            ' several match.
            query.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.FI.ScanDate, False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            Return query.GetFirstRowData(oDataBlock)
        End Function)

        ' A cache hit or miss returning no row yields Nothing rather than an empty object.
        If row IsNot Nothing Then
            Return New clFile(oDataBlock, row)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores arrData as the new current file of the given DMS type for riTarget and retires the
    ''' previous version, optionally adding PNG thumbnails as separate related files. Throws
    ''' ArgumentException for an invalid target or empty type, file type or data.
    ''' </summary>
    Public Shared Sub SetRelatedFile(oDataBlock As clDataBlock, riTarget As clRowIdentifier, strDMSType As String, strFileType As String, arrData() As Byte, Optional bCreateThumbnail As Boolean = False, Optional arrThumbnailSizes As IEnumerable(Of Size) = Nothing, Optional cropImage As Boolean = False)
        If riTarget Is Nothing OrElse Not mdTools.IsValidIdentifier(riTarget) Then _
       Throw New ArgumentException("riTarget is not a valid clRowIdentifier")
        If IsEmpty(strDMSType) Then _
       Throw New ArgumentException("strDMSType cannot be empty")
        If IsEmpty(strFileType) Then _
       Throw New ArgumentException("strFileType cannot be empty")
        If arrData Is Nothing OrElse arrData.Length = 0 Then _
       Throw New ArgumentException("arrData cannot be empty")

        Dim bulk As New clRowObjectsBulk()
        Dim newRow As clRowData
        ' Queried directly rather than through the cache, so the row retired below is the one
        ' current in the database.
        Dim oldRow = GetCurrentRelatedFile(oDataBlock, riTarget, strDMSType)
        If oldRow IsNot Nothing Then
            ' The new version copies the old row's columns under a fresh counter key and keeps the
            ' old row as history.
            newRow = oldRow.CloneForAddNew(xtbl.FI.Table.GetCounterValue(oDataBlock))
            ' The old row is marked obsolete and saved in the same bulk as the new one, so both
            ' changes are stored together in bulk.Save.
            oldRow.SetFieldData(xtbl.FI.Obsolete, True)
            oldRow.SaveBulk(bulk)
            ' File-specific columns are cleared so that nothing from the old file is carried into
            ' the new row before it is filled below.
            newRow.SetFieldData(xtbl.FI.FileHash, Nothing)
            newRow.SetFieldData(xtbl.FI.File, Nothing)
            newRow.SetFieldData(xtbl.FI.FileSize, Nothing)
            newRow.SetFieldData(xtbl.FI.Designation, Nothing)
            newRow.SetFieldData(xtbl.FI.ScanDate, Nothing)
        Else
            ' With no previous version a blank row with an automatic counter key is used.
            newRow = oDataBlock.GetNewRowWithAutocounter(xtbl.FI.Table)
        End If

        Dim oFile As New clFile(oDataBlock, newRow)

        ' With DMS type "ProfileImage" and a target whose web ID is "X", the designation becomes
        ' "ProfileImage_X".
        oFile.Designation = strDMSType + "_" + riTarget.WebFullID
        oFile.ScanDate = Date.Today
        oFile.DMSType = strDMSType
        oFile.FileType = strFileType
        oFile.Target = riTarget

        ' The storage name is derived from the new row's key through GetResultingArchive, so each
        ' version gets its own file.
        Dim strFinalStorageFileName = oFile.GetResultingArchive(oFile.Designation + "." + strFileType)

        ' The bytes are written before the rows are saved; File stores the path that WriteAllBytes
        ' reports, converted to an archive path.
        oFile.File = MakeArchivePath(clArchiveStorage.WriteAllBytes(strFinalStorageFileName, arrData))

        oFile.SaveBulk(bulk)

        ' Writes the obsolete marker and the new row in one save call.
        bulk.Save(oDataBlock)

        ' Drops only the GetRelatedFile entry for this target and type, so the next lookup sees
        ' the new row.
        oDataBlock.Cache.Remove(clCache.BuildCachePath("related_file", riTarget.WebFullID, strDMSType))

        ' Thumbnails are generated after the main file is saved, so a thumbnail failure never
        ' undoes the main file.
        If bCreateThumbnail Then
            Try
                ' With no sizes given, one thumbnail is made at the imaging default size.
                If arrThumbnailSizes Is Nothing OrElse Not arrThumbnailSizes.Any Then
                    arrThumbnailSizes = New List(Of Size) From {clImaging.GetThumbDefaultSize()}
                End If
                For Each itm In arrThumbnailSizes
                    Using ms As New IO.MemoryStream()
                        ' Label in the form "WxH", for example "200x150", which becomes part of
                        ' the thumbnail's DMS type.
                        Dim strThumbLabel = String.Concat(itm.Width.ToString(), "x", itm.Height.ToString())
                        clImaging.CreateThumbnail(New Bitmap(System.Drawing.Image.FromStream(New IO.MemoryStream(arrData))), itm, cropImage).Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        ' The recursive call leaves bCreateThumbnail at its default of False, so
                        ' thumbnails never get thumbnails of their own; each size is versioned
                        ' like any other related file.
                        SetRelatedFile(oDataBlock, riTarget, String.Concat(strDMSType, ThumbnailSuffix, "_", strThumbLabel), "png", ms.ToArray)
                    End Using
                Next
            Catch ex As Exception
                ' Any failure, such as data that is not an image, is only logged; the caller is
                ' not told.
                LogException("clFile:SetRelatedFile:CreateThumbnail", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the content of an existing file record and returns the new version's identifier.
    ''' riTarget is matched against the sequence and owner through GetCurrentFile; when nothing
    ''' matches, an exception is thrown instead of creating a new record.
    ''' </summary>
    Public Shared Function SetRelatedFile(oDataBlock As clDataBlock, riTarget As clRowIdentifier, arrData() As Byte) As clRowIdentifier
        If riTarget Is Nothing OrElse Not mdTools.IsValidIdentifier(riTarget) Then
            Throw New ArgumentException("riTarget is not a valid clRowIdentifier")
        End If
        If arrData Is Nothing OrElse arrData.Length = 0 Then _
           Throw New ArgumentException("arrData cannot be empty")

        Dim bulk As New clRowObjectsBulk()
        Dim newRow As clRowData
        ' The key of riTarget is compared with the Sequence column, not with the Target columns
        ' used by the other overload.
        Dim oldRow = GetCurrentFile(oDataBlock, riTarget)
        If oldRow IsNot Nothing Then
            newRow = oldRow.CloneForAddNew(xtbl.FI.Table.GetCounterValue(oDataBlock))
            oldRow.SetFieldData(xtbl.FI.Obsolete, True)
            oldRow.SaveBulk(bulk)
            newRow.SetFieldData(xtbl.FI.FileHash, Nothing)
            newRow.SetFieldData(xtbl.FI.File, Nothing)
            newRow.SetFieldData(xtbl.FI.FileSize, Nothing)
            newRow.SetFieldData(xtbl.FI.ScanDate, Nothing)
        Else
            ' Unlike the other overload, this one only replaces content and never creates a first
            ' version.
            Throw New Exception("No file found by the SequenceId")
        End If

        ' Designation and FileType come from the cloned row, so the new version keeps the old file
        ' name; the size is taken from the data length.
        Dim oFile As New clFile(oDataBlock, newRow) With {
        .ScanDate = Date.Today,
        .FileSize = arrData.Length
    }
        ' The storage name is built from the old name's parts under the new key, through
        ' GetResultingArchive.
        Dim strFinalStorageFileName = oFile.GetResultingArchive(oFile.FileName)
        oFile.File = MakeArchivePath(clArchiveStorage.WriteAllBytes(strFinalStorageFileName, arrData))

        oFile.SaveBulk(bulk)

        bulk.Save(oDataBlock)

        ' Removes the entry that GetRelatedFiles uses for this web ID, so the version list is
        ' rebuilt on the next call.
        oDataBlock.Cache.Remove(clCache.BuildCachePath("related_file", riTarget.WebFullID))

        ' The identifier of the newly created version, not of the retired one.
        Return oFile.Identifier
    End Function

    ''' <summary>
    ''' Finds the non-obsolete row whose Sequence and TargetOwner match riTarget's key and owner.
    ''' </summary>
    Private Shared Function GetCurrentFile(oDataBlock As clDataBlock, riTarget As clRowIdentifier) As clRowData
        Dim query = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
        query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, xtbl.FI.Sequence, xtbl.FI.TargetOwner))
        query.Where.AddSimplePart(xtbl.FI.Obsolete, False)
        Return query.GetFirstRowData(oDataBlock)
    End Function


    ''' <summary>
    ''' Retires every current file of the type for the target, one row per pass, until the query
    ''' finds none. Each row is saved at once so the next query no longer returns it, which also
    ''' clears duplicates.
    ''' </summary>
    Public Shared Sub RemoveRelatedFile(oDataBlock As clDataBlock, riTarget As clRowIdentifier, strDMSType As String)
        Dim oRow As clRowData = GetCurrentRelatedFile(oDataBlock, riTarget, strDMSType)
        Do While oRow IsNot Nothing
            oRow.SetFieldData(xtbl.FI.Obsolete, True)
            oRow.Save(oDataBlock)
            oRow = GetCurrentRelatedFile(oDataBlock, riTarget, strDMSType)
        Loop
    End Sub

    ''' <summary>
    ''' Returns all versions for the target, oldest first, each labelled with a Version "V1", "V2"
    ''' and so on. There is no Obsolete filter, so superseded rows are included and numbered too;
    ''' the list is cached under the target's web ID.
    ''' </summary>
    Public Shared Function GetRelatedFiles(oDataBlock As clDataBlock, riTarget As clRowIdentifier) As List(Of clFile)
        Return oDataBlock.Cache.GetCacheEntryOrCreate(Of List(Of clFile))(
        clCache.BuildCachePath("related_file", riTarget.WebFullID),
        {xtbl.FI.TableID},
        clCache.clCacheDurations.RelatedFile,
        Function()
            Dim query = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
            ' A copy of riTarget is passed to the condition and matched against Sequence,
            ' TargetOwner and TargetTable.
            query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(riTarget), xtbl.FI.Sequence, xtbl.FI.TargetOwner, xtbl.FI.TargetTable))
            query.Sort.Add(xtbl.FI.Created, False)
            Dim oFiles = query.GetRows(Of clFile)(oDataBlock, Function(ab As clDataBlock, bb As clRowData) New clFile(ab, bb))
            ' The final order is by Created ascending, whatever order the query used; a missing
            ' Created falls back to a fixed early date and so sorts first.
            Dim sorted As List(Of clFile) = oFiles.OrderBy(Function(f) If(f.Created, #1/1/1900#)).ToList()
            'setzt die property Version
            For i As Integer = 0 To sorted.Count() - 1
                sorted(i).Version = "V" + (i + 1).ToString()
            Next
            Return sorted
        End Function
    )
    End Function

    ''' <summary>
    ''' Uses the same filters as the query in GetRelatedFile, but without the cache, the extension
    ''' filter or sorting; used where the row being changed must come from the database.
    ''' </summary>
    Private Shared Function GetCurrentRelatedFile(oDataBlock As clDataBlock, riTarget As clRowIdentifier, strDMSType As String) As clRowData
        Dim query = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
        query.Where.AddSimplePart(xtbl.FI.DMSType, strDMSType)
        query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, xtbl.FI.TargetID, xtbl.FI.TargetOwner, xtbl.FI.TargetTable))
        query.Where.AddSimplePart(xtbl.FI.Obsolete, False)
        query.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.FI.EventID))
        query.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.FI.CaseID))
        Return query.GetFirstRowData(oDataBlock)
    End Function

#End Region 'Hilfsfunktionen
End Class
