' Routes archive file operations to a storage provider and then delegates reading, writing,
' hashing, copying and deletion to it through a clArchiveStorageSpec that bundles the file name,
' event row and provider. The provider is chosen either from a configured storage name
' (Filesystem, S3, ELO, EASY) or from a file name's prefix. Writes follow an open, fill, commit
' order: Commit runs before the stream is disposed, and callers must keep the name that Commit
' returns. Settings.DBProps may be absent early in startup, so several members fall back to the
' Windows file system provider or the OS path separator. The file also holds a bulk move of file
' rows into S3 and a change-event message that forwards row changes to notification endpoints.
Imports System.IO
Imports System.Threading
Imports eAgentur.BIZNET.DOMAIN.Common
Imports eAgentur.xtbl
Imports iTextSharp.text.pdf.parser
Imports System.Text.RegularExpressions
Imports mimevel.crypto
Imports mimevel.TinyS3Client

''' <summary>
''' Every member is Shared; the only cached state is the lazily resolved default provider.
''' </summary>
Public Class clArchiveStorage
    ''' <summary>
    ''' When GetDebugFlag returns a non-empty value for one of these names,
    ''' GetArchiveStorageProvider uses that value as the storage name instead of the configured
    ''' setting for that target.
    ''' </summary>
    Friend Const cstr_DebugFlagPaymentFileStorageProvider As String = "ArchiveStoragePaymentStorageProvider"
    Friend Const cstr_DebugFlagCMSFileStorageProvider As String = "ArchiveStorageCMSStorageProvider"
    Friend Const cstr_DebugFlagReceiptFileStorageProvider As String = "ArchiveStorageReceiptStorageProvider"


    ''' <summary>
    ''' Without DbProps the Lazy is not touched, so it is never resolved from a missing setting;
    ''' once DbProps exist, the first read fixes the provider for the life of the process.
    ''' </summary>
    Public Shared ReadOnly Property DefaultStorage As IArchiveStorageProvider
        Get
            'NOTE: this test is for assembly load only!
            If Settings?.DbProps Is Nothing Then 'maybe we are just started and no DBProps are loaded
                Return clWindowsFileSystemArchiveStorageProvider.Instance
            End If
            Return moDefaultStorage.Value
        End Get
    End Property

    ''' <summary>
    ''' Maps an exact storage name to its provider singleton; any other name, including Nothing,
    ''' throws MimevelException, which is the exception GetArchiveStorageProvider(enArchiveTarget)
    ''' catches.
    ''' </summary>
    Public Shared Function GetStorageProviderByName(strStorageName As String) As IArchiveStorageProvider
        If strStorageName = "S3" Then
            Return clS3ArchiveStorageProvider.Instance
        ElseIf strStorageName = "ELO" Then
            Return clEloArchiveStorageProvider.Instance
        ElseIf strStorageName = "EASY" Then
            Return clEasyArchiveStorageProvider.Instance
        ElseIf strStorageName = "Filesystem" Then
            Return clWindowsFileSystemArchiveStorageProvider.Instance
        Else
            Throw New mimevel.common.Exceptions.MimevelException("Unknown archive storage type " & strStorageName)
        End If
    End Function

    ''' <summary>
    ''' The default provider is resolved once, so later changes to DefaultArchiveStorage are not
    ''' seen through DefaultStorage; a Lazy built from only a factory caches an exception the
    ''' factory throws, so an unknown name makes every later read of Value rethrow.
    ''' </summary>
    Public Shared Property moDefaultStorage As New Lazy(Of IArchiveStorageProvider)(Function() GetStorageProviderByName(Settings.DBProps.DefaultArchiveStorage.Value))

    Public Shared ReadOnly Property DefaultArchivePath As String
        Get
            ' Unlike DefaultStorage, this resolves the setting on every call and so follows
            ' setting changes.
            Return GetStorageProviderByName(Settings.DBProps.DefaultArchiveStorage.Value).DefaultArchivePath
        End Get
    End Property

    Public Shared Function GetArchiveStorageProvider(strFilename As String) As IArchiveStorageProvider
        strFilename = FixPath(strFilename)
        If strFilename.StartsWith("s3:") Then
            Return clS3ArchiveStorageProvider.Instance
        End If
        If strFilename.StartsWith("elodms:") Then
            Return clEloArchiveStorageProvider.Instance
        End If
        If strFilename.StartsWith("easydms:") Then
            Return clEasyArchiveStorageProvider.Instance
        End If
        If strFilename.Contains("://") Then
            Throw New mimevel.common.exceptions.MimevelException("Not yet supported protocol in file spec " & strFilename)
        End If
        Return clWindowsFileSystemArchiveStorageProvider.Instance
    End Function

    ''' <summary>
    ''' Receipt, Payment and CMS let a debug flag override their setting; Archive always uses the
    ''' default setting, and a target not listed in the Select falls through to the default after
    ''' the Try.
    ''' </summary>
    Friend Shared Function GetArchiveStorageProvider(enArchiveTarget As enArchiveStorageTarget) As IArchiveStorageProvider
        Try
            Select Case enArchiveTarget

                Case enArchiveStorageTarget.Archive
                    Return GetStorageProviderByName(Settings.DBProps.DefaultArchiveStorage.Value)
                Case enArchiveStorageTarget.Receipt
                    If IsNotEmpty(GetDebugFlag(cstr_DebugFlagReceiptFileStorageProvider)) Then
                        Return GetStorageProviderByName(GetDebugFlag(cstr_DebugFlagReceiptFileStorageProvider))
                    End If
                    Return GetStorageProviderByName(Settings.DBProps.ReceiptArchiveStorage.Value)
                Case enArchiveStorageTarget.Payment
                    If IsNotEmpty(GetDebugFlag(cstr_DebugFlagPaymentFileStorageProvider)) Then
                        Return GetStorageProviderByName(GetDebugFlag(cstr_DebugFlagPaymentFileStorageProvider))
                    End If
                    Return GetStorageProviderByName(Settings.DBProps.PaymentArchiveStorage.Value)
                Case enArchiveStorageTarget.CMS
                    If IsNotEmpty(GetDebugFlag(cstr_DebugFlagCMSFileStorageProvider)) Then
                        Return GetStorageProviderByName(GetDebugFlag(cstr_DebugFlagCMSFileStorageProvider))
                    End If
                    Return GetStorageProviderByName(Settings.DBProps.CMSArchiveStorage.Value)
            End Select
        Catch ex As mimevel.common.Exceptions.MimevelException
            ' Only MimevelException is caught. An unknown provider name is logged and the
            ' default storage is used, so archived files stay reachable.
            LogException("clArchiveStorage.GetArchiveStorageProvider", ex) 'will be catched below and default storage provider is used
        End Try
        ' otherwise if there are settings problems we can not access the archived files
        Return GetStorageProviderByName(Settings.DBProps.DefaultArchiveStorage.Value)

    End Function

    ''' <summary>
    ''' Returns a list of available storage provider where the hosting resource could be configured
    ''' </summary>
    ''' <remarks>This is meant for Account setup CfgAUPaymentArchiveLoc or other location config settings.
    ''' </remarks>
    ''' <returns></returns>
    Friend Shared Function GetAvailableStorageProvider() As List(Of String)
        ' Filesystem is always offered first, and each other name is added only when its archive
        ' path setting is non-empty, so with only the S3 path set the result is Filesystem, S3.
        Dim res As New List(Of String)
        res.Add("Filesystem")
        If IsNotEmpty(Settings.DBProps.ArchivePathS3.Value) Then
            res.Add("S3")
        End If
        If IsNotEmpty(Settings.DBProps.ArchivePathElo.Value) Then
            res.Add("ELO")
        End If
        If IsNotEmpty(Settings.DBProps.ArchivePathEasy.Value) Then
            res.Add("EASY")
        End If
        Return res
    End Function

    ''' <summary>
    ''' The answer comes from the provider picked by prefix, so it is True for a drive path and
    ''' False for an s3: name.
    ''' </summary>
    Public Shared Function IsLocalFilesystem(strFilename As String) As Boolean
        strFilename = FixPath(strFilename)
        Return GetArchiveStorageProvider(strFilename).IsRealFilesystem
    End Function


    ''' <summary>
    ''' The provider is chosen from the raw name, which GetArchiveStorageProvider fixes itself, and
    ''' the provider parses the fixed name into the spec.
    ''' </summary>
    Public Shared Function GetStorageSpec(strFilename As String) As clArchiveStorageSpec
        Return GetArchiveStorageProvider(strFilename).ParseStorageFileName(FixPath(strFilename))
    End Function

    ''' <summary>
    ''' Only provider types are compared, not locations, so names under two different S3 roots count
    ''' as the same storage.
    ''' </summary>
    Public Shared Function IsSameStorage(strArchivePath1 As String, strArchivePath2 As String) As Boolean
        Return GetStorageSpec(strArchivePath1).StorageProvider.ArchiveStorageType = GetStorageSpec(strArchivePath2).StorageProvider.ArchiveStorageType
    End Function

    ''' <summary>
    ''' DefaultStorage is the file system provider while DbProps is missing, so early in startup
    ''' only file system paths count as default.
    ''' </summary>
    Public Shared Function IsDefaulStorage(strArchivePath As String) As Boolean
        Return GetStorageSpec(strArchivePath).StorageProvider.ArchiveStorageType = DefaultStorage.ArchiveStorageType
    End Function

    ''' <summary>
    ''' With the default True every read goes through the spec's OpenFileStream; only an explicit
    ''' False lets a provider implementing IStreamimgArchiveStorageProvider return its own read
    ''' stream.
    ''' </summary>
    Public Shared Function OpenArchiveFileStreamForReading(strFilename As String, Optional bForceMemoryStream As Boolean = True) As Stream
        Dim oSpec = clArchiveStorage.GetStorageSpec(strFilename)
        If bForceMemoryStream = False Then
            Dim oStreamStorage = TryCast(oSpec.StorageProvider, IStreamimgArchiveStorageProvider)
            If oStreamStorage IsNot Nothing Then
                Return oStreamStorage.OpenReadStream(strFilename, oSpec.EventRowId)
            End If
        End If
        Return oSpec.OpenFileStream(FileAccess.Read)
    End Function

    ''' <summary>
    ''' Commit makes the same choice from the same flag, so passing the same value there sends a
    ''' streaming provider's stream on to CommitWriteStream.
    ''' </summary>
    Public Shared Function OpenArchiveFileStreamForWriting(strFilename As String, Optional bForceMemoryStream As Boolean = True) As Stream
        Dim oSpec = clArchiveStorage.GetStorageSpec(strFilename)
        If bForceMemoryStream = False Then
            Dim oStreamStorage = TryCast(oSpec.StorageProvider, IStreamimgArchiveStorageProvider)
            If oStreamStorage IsNot Nothing Then
                Return oStreamStorage.OpenWriteStream(strFilename, oSpec.EventRowId, False)
            End If
        End If
        Return oSpec.OpenFileStream(FileAccess.Write)
    End Function

    Public Shared Function WriteAllBytes(strFilename As String, binaryData As Byte()) As String
        ' Commit runs inside the Using, so it sees the stream before disposal, and its returned
        ' name replaces the input; the caller may therefore get back a different file name.
        Using oStm = GetStorageSpec(strFilename).OpenFileStream(FileAccess.Write)
            oStm.Write(binaryData, 0, binaryData.Length)
            strFilename = Commit(oStm, strFilename)
        End Using
        Return strFilename
    End Function

    ''' <summary>
    ''' Builds a spec without parsing the name or touching storage, so nothing is checked for
    ''' existence here.
    ''' </summary>
    Public Shared Function PrepareForAddNewEvent(strFileName As String, ridEvent As clRowIdentifier) As clArchiveStorageSpec
        Dim oStorage = GetArchiveStorageProvider(strFileName)
        Return New clArchiveStorageSpec With {.FileName = strFileName, .EventRowId = ridEvent, .StorageProvider = oStorage}
    End Function

    ''' <summary>
    ''' Always formats with the default provider, regardless of where the event's current file
    ''' lives.
    ''' </summary>
    Public Shared Function FormatFinalStorageFileName(rid As clRowIdentifier, strSuffix As String, strExtension As String) As String
        Return DefaultStorage.FormatFinalStorageFileName(rid, strSuffix, strExtension)
    End Function

    Public Shared Function Exists(strFilename As String) As Boolean
        ' A Nothing name returns False before any provider lookup or FixPath call.
        If strFilename Is Nothing Then Return False
        Dim oSpec = GetStorageSpec(strFilename)
        Return oSpec.Exists()
    End Function

    Public Shared Function ReadAllBytes(strFilename As String) As Byte()
        ' 65536 is only an initial capacity; the buffer grows for larger files, and ToArray copies
        ' out exactly the bytes read.
        Dim oResultBin As New MemoryStream(65536)
        Using oInStm = GetStorageSpec(strFilename).OpenFileStream(FileAccess.Read)
            oInStm.CopyTo(oResultBin)
        End Using
        Return oResultBin.ToArray()
    End Function

    ''' <summary>
    ''' Only local paths are actually tested; any other storage reports True because there is no
    ''' directory to check here.
    ''' </summary>
    Public Shared Function DirExists(strDir As String) As Boolean
        If IsLocalFilesystem(strDir) = True Then
            Return Directory.Exists(strDir)
        Else
            Return True
        End If
    End Function

    Public Shared Function GetFileSizeAndHash(strFileName As String) As (strHash As String, lSize As Long?)
        Return GetStorageSpec(strFileName).GetFileSizeAndHash
    End Function

    Public Shared Function GetFileSize(strFileName As String) As Long
        Return GetStorageSpec(strFileName).GetFileSize
    End Function

    ''' <summary>
    ''' Returns Nothing when the provider lacks IArchiveStorageFileInfoEx, whereas
    ''' GetFileSizeAndHash and GetFileSha256 fall back to reading the whole file.
    ''' </summary>
    Public Shared Function GetFileHash(strFileName As String) As String
        Return GetStorageSpec(strFileName).GetFileHash
    End Function

#Region "sha256"

    Public Shared Function GetFileSha256(strFileName As String) As String
        Return GetStorageSpec(strFileName).GetFileSha256
    End Function

#End Region

    Public Shared Function FixPath(text As String) As String
        Return mdTools.FixPath(text)
    End Function

    ''' <summary>
    ''' A copy is a Move that keeps the source.
    ''' </summary>
    Public Shared Function Copy(strSource As String, strDest As String) As String
        Return Move(strSource, strDest, False)
    End Function

    ''' <summary>
    ''' Returns the destination name as finally stored: on the stream path it is Commit's result,
    ''' and on the file system path it is the input unchanged.
    ''' </summary>
    Public Shared Function Move(strSource As String, strDest As String, Optional bDelete As Boolean = True) As String
        Dim oSrcSpec = GetStorageSpec(strSource)
        Dim oDestStorage = GetStorageSpec(strDest)

        ' When both sides are real file systems, File.Copy overwrites an existing destination, and
        ' the source is deleted only after the copy returned.
        If oSrcSpec.StorageProvider.IsRealFilesystem = True AndAlso oDestStorage.StorageProvider.IsRealFilesystem = True Then
            'Optimized version for having systemfile storage
            File.Copy(strSource, strDest, True)
            If bDelete Then
                File.Delete(strSource)
            End If
        Else
            Using oSrcStm = oSrcSpec.OpenFileStream(FileAccess.Read)
                ' Any exception from opening, copying, committing or deleting the source leads to
                ' deleting the destination; it is not rethrown, so the method still returns
                ' strDest.
                Try
                    Using oFileInStm = oDestStorage.OpenFileStream(FileAccess.Write)

                        oSrcStm.CopyTo(oFileInStm)

                        ' Commit happens inside the inner Using, before the destination stream is
                        ' disposed, and the source is deleted only after Commit returned.
                        strDest = Commit(oFileInStm, strDest)

                        If bDelete Then
                            oSrcSpec.DeleteFile()
                        End If
                    End Using
                Catch
                    'delete dest file when we not build correctly
                    oDestStorage.DeleteFile()
                End Try
            End Using
        End If

        'return the commited file name
        Return strDest
    End Function

    Public Shared Sub Delete(strFileName As String)
        GetStorageSpec(strFileName).DeleteFile()
    End Sub

    ''' <summary>
    ''' Only logs and records a startup error; it does not stop startup or change the configured
    ''' storage.
    ''' </summary>
    Friend Shared Sub CheckSystem()
        If Settings.DBProps.DefaultArchiveStorage.Value = "Filesystem" AndAlso RunningInContainer Then
            Const strMsg As String = "containers can not use Filesystem as ArchiveStorage"
            LogError(NameOf(clArchiveStorage), strMsg, Nothing)
            StartUpInfo.AddStartUpError("ArchiveStorage", strMsg)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the open methods: with False and a streaming provider the stream goes to
    ''' CommitWriteStream, otherwise to the provider's Commit, and the returned name is the one to
    ''' store.
    ''' </summary>
    Public Shared Function Commit(oStm As System.IO.Stream, strFilename As String, Optional bForceMemoryStream As Boolean = True) As String
        Dim oSpec = clArchiveStorage.GetStorageSpec(strFilename)
        If bForceMemoryStream = False Then
            Dim oStreamStorage = TryCast(oSpec.StorageProvider, IStreamimgArchiveStorageProvider)
            If oStreamStorage IsNot Nothing Then
                Return oStreamStorage.CommitWriteStream(oStm, strFilename)
            End If
        End If
        Return oSpec.StorageProvider.Commit(oStm, strFilename)
    End Function


    ''' <summary>
    ''' moves all archive entries in fi-file directly in s3 storage
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="cancellationToken"></param>
    Public Shared Sub MoveFilesToS3Storage(DataBlock As clDataBlock, cancellationToken As System.Threading.CancellationToken)
        ' The target provider comes from the S3 path's prefix rather than from a storage name
        ' setting.
        Dim oS3Storage As IArchiveStorageProvider = clArchiveStorage.GetArchiveStorageProvider(Settings.DBProps.ArchivePathS3.Value)
        Dim lstEventRows As New List(Of clRowData)
        ' The bracketed percent signs make LIKE match FI_File values that begin with the literal
        ' text %archivePath%, that is, paths still written with that placeholder; NOLOCK reads
        ' without waiting on row locks.
        For Each rowFile In DataBlock.ExecLayer.ExecuteDataReader("SELECT  FI_ID, FI_Owner, FI_File FROM crm_FI_Files WITH(NOLOCK) WHERE FI_File LIKE '[%]archivePath[%]%' AND FI_Obsolete=0").AsEnumerable
            ' Cancellation exits before the update loop, so copies already made stay in S3 while
            ' no row is changed.
            If cancellationToken.IsCancellationRequested Then Exit Sub
            Dim eventId As String = rowFile.GetString(0)
            Dim owner As String = rowFile.GetString(1)
            Dim archivePath As String = clArchiveStorage.FixPath(rowFile.GetString(2))
            ' Rows whose file is not found on disk are skipped and keep their old path.
            If IO.File.Exists(archivePath) Then
                Dim ridEvent As New clRowIdentifier(eventId, owner, FI.Table)
                Dim newArchivePath As String = oS3Storage.FormatFinalStorageFileName(ridEvent, "", IO.Path.GetExtension(archivePath))
                Trace($"copying {archivePath} to {newArchivePath}")
                clArchiveStorage.Copy(archivePath, newArchivePath)
                Dim rowEvent = New clRowData(ridEvent)
                Trace(MakeS3ArchivePath(newArchivePath))
                ' The stored path is rewritten with the %ArchivePathS3% placeholder so the row
                ' does not embed the configured S3 root.
                rowEvent.SetFieldData("7Q801", MakeS3ArchivePath(newArchivePath), False)
                ' The size is read from the local source, which Copy leaves in place.
                rowEvent.SetFieldData("7Q898", mdTypes.MakeIntNullable(clArchiveStorage.GetFileSize(archivePath)), False)
                rowEvent.Status = clRowData.enRowStatus.enReady
                lstEventRows.Add(rowEvent)
            End If
        Next
        'save changed S3 path
        For Each rowEvent In lstEventRows
            ' Updates run only after the whole scan, one statement per collected row.
            DataBlock.ExecLayer.ExecuteWithParameters("update crm_FI_Files set FI_File=@new_archive_path WHERE FI_ID=@id",
                                                      New System.Data.Common.DbParameter() {
                                                          New Microsoft.Data.SqlClient.SqlParameter("@new_archive_path", rowEvent.FieldData("7Q801").ValueString),
                                                          New Microsoft.Data.SqlClient.SqlParameter("@id", rowEvent.FieldData("7Q000").ValueString)},
                                                      True, 0)
        Next
    End Sub

    ''' <summary>
    ''' A case-insensitive literal replace of every occurrence: with ArchivePathS3 set to
    ''' "s3:bucket/arch/", the name "S3:Bucket/arch/a/x.pdf" becomes "%ArchivePathS3%/a/x.pdf".
    ''' </summary>
    Public Shared Function MakeS3ArchivePath(strFullPath As String) As String
        Return Regex.Replace(strFullPath, Regex.Escape(Settings.DBProps.ArchivePathS3.StringValue), "%ArchivePathS3%/", RegexOptions.IgnoreCase)
    End Function
End Class

''' <summary>
''' Path helpers that follow .NET Path rules, except GetDirectoryName, which splits names outside
''' the file system at the last forward slash.
''' </summary>
Public Class clArchiveStoragePath
    Public Shared Function ChangeExtension(strFilename As String, strExt As String) As String
        Return Path.ChangeExtension(strFilename, strExt)
    End Function

    Public Shared Function GetFileName(strPath As String) As String
        Return Path.GetFileName(strPath)
    End Function

    Public Shared Function GetExtension(strPath As String) As String
        Return Path.GetExtension(strPath)
    End Function

    ''' <summary>
    ''' For example, "s3:bucket/a/x.pdf" gives "s3:bucket/a", while a drive path goes through
    ''' Path.GetDirectoryName.
    ''' </summary>
    Public Shared Function GetDirectoryName(strRealFileName As String) As String
        If clArchiveStorage.GetArchiveStorageProvider(strRealFileName).IsRealFilesystem Then
            Return Path.GetDirectoryName(strRealFileName)
        Else
            Return strRealFileName.Left(strRealFileName.LastIndexOf("/"c))
        End If
    End Function


    ''' <summary>
    ''' Falls back to the OS separator when settings are not loaded or resolving the default
    ''' provider throws, for instance when the cached Lazy holds an exception from an unknown
    ''' storage name.
    ''' </summary>
    Public Shared ReadOnly Property PathSeparatorChar As Char
        Get
            If Settings.DBProps Is Nothing Then Return Global.System.IO.Path.DirectorySeparatorChar
            Try
                Return clArchiveStorage.DefaultStorage.PathSeparatorChar
            Catch ex As Exception
                'for old test using cWnd for cObj (e.g. QryCheckTrace) directory and filename!
                Return Global.System.IO.Path.DirectorySeparatorChar
            End Try
        End Get
    End Property
End Class

''' <summary>
''' Carries one file's name, owning event row and provider, and forwards each operation to the
''' provider with FileName and EventRowId, so those three must be set before use.
''' </summary>
Public Class clArchiveStorageSpec
    Public FileName As String
    Public EventRowId As clRowIdentifier
    Public ExternalId As String  'the internal id of file
    Public StorageProvider As IArchiveStorageProvider

    Public Function GetFileSize() As Long
        Return StorageProvider.GetFileSize(FileName, EventRowId)
    End Function

    Public Function GetFileHash() As String
        Dim oDirectStorage = TryCast(StorageProvider, IArchiveStorageFileInfoEx)
        If oDirectStorage IsNot Nothing Then
            Dim hashAndSize = oDirectStorage.GetFileHashAndSize(FileName, EventRowId)
            Return hashAndSize.Item1
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Providers implementing IArchiveStorageFileInfoEx answer directly; otherwise the whole file
    ''' is read through a forced memory stream to hash it.
    ''' </summary>
    Public Function GetFileSizeAndHash() As (strHash As String, lSize As Long?)
        Dim oDirectStorage = TryCast(StorageProvider, IArchiveStorageFileInfoEx)
        If oDirectStorage IsNot Nothing Then
            Return oDirectStorage.GetFileHashAndSize(FileName, EventRowId)
        Else
            'fallback solution for filesystem read all bytes to hash and return
            Using oInStm As Stream = eAgentur.clArchiveStorage.OpenArchiveFileStreamForReading(FileName, True)
                Dim strHash = clCryptoAPI.CreateHashSHA256(oInStm)
                ' Sizes above Integer.MaxValue are clamped, so a 3,000,000,000-byte file reports
                ' 2147483647.
                Return (strHash, If(oInStm.Length > Integer.MaxValue, Integer.MaxValue, mdTypes.MakeIntNullable(oInStm.Length)))
            End Using
        End If
    End Function
    ''' <summary>
    ''' computes the sha256 hash of the file
    ''' </summary>
    ''' <returns></returns>
    Public Function GetFileSha256() As String
        ' Always reads the full content, even when the provider could supply a hash itself.
        Using oInStm As Stream = eAgentur.clArchiveStorage.OpenArchiveFileStreamForReading(FileName, True)
            Dim strHash = clCryptoAPI.CreateHashSHA256(oInStm)
            Return strHash
        End Using
    End Function

    Public Function AsFile() As mdTools.clTemporaryFile
        Return StorageProvider.AccessAsWindowsFile(FileName, EventRowId)
    End Function

    Public Function AsStream(Optional mode As FileAccess = FileAccess.Read) As Stream
        Return StorageProvider.OpenFileStream(FileName, EventRowId, mode)
    End Function

    Public Function AsByte() As Byte()
        Using oStm = AsStream()
            Using oMemStm As New MemoryStream
                oStm.CopyTo(oMemStm)
                Return oMemStm.ToArray
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Any failure to open or decode the image yields Nothing instead of an exception.
    ''' </summary>
    Public Function AsImage() As Image
        Try
            Return Image.FromStream(AsStream())
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        Return Nothing
    End Function

    Public Function OpenFileStream(fileAccess As FileAccess) As Stream
        Return StorageProvider.OpenFileStream(FileName, EventRowId, fileAccess)
    End Function

    Public Function Exists() As Boolean
        Return StorageProvider.Exists(FileName, EventRowId)
    End Function

    Public Sub DeleteFile()
        StorageProvider.DeleteFile(FileName, EventRowId)
    End Sub

    ''' <summary>
    ''' The destination must resolve to the same provider class; that provider then receives both
    ''' specs and performs the rename.
    ''' </summary>
    Friend Sub RenameTo(strDest As String)
        Dim oDestSpec = clArchiveStorage.GetStorageSpec(strDest)
        If oDestSpec.StorageProvider.GetType IsNot StorageProvider.GetType Then
            Throw New IO.IOException($"Source and dest Storage System must be identical. Source={FileName} Dest={strDest}")
        End If
        StorageProvider.RenameTo(Me, oDestSpec)
    End Sub

End Class

''' <summary>
''' A change-event message that hands the new row first to an optional hook and then to the live
''' client.
''' </summary>
Public Class clDataChangeEvent_ChangeNotifier : Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' Being Shared, one assignment serves every instance; while it is Nothing, only the live
    ''' client is notified.
    ''' </summary>
    Public Shared NotifyEndpoint As Action(Of clRowData, String)

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        ' Any exception, including one thrown by NotifyEndpoint, skips the remaining steps and is
        ' shown through ShowError without being rethrown, so Run always returns Nothing.
        Try
            If NotifyEndpoint IsNot Nothing Then
                NotifyEndpoint(oRowNew, strUser)
            End If
            Dim strEntity As String = oRowNew.Table.Entity
            Dim strKey As String = oRowNew.Key
            Dim strChangeUser As String = strUser
            ' The live client is notified only when its reported version is above the threshold
            ' shown.
            If mdEService.GetMimevelLiveVersion() > New Version("5.31.0323") Then
                mdGlobals.MimevelLiveClient.ChangeNotify(strEntity, strChangeUser, strKey)
            End If
        Catch ex As Exception
            ShowError(ex, _T("Error in clDataChangeEvent_Notifier", Nothing), True)
        End Try
        Return Nothing

    End Function

End Class
