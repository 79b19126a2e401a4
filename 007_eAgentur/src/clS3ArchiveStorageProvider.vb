' Keeps archive files in an S3 bucket through MimevelS3ArchiveFileStorage, addressing each file by
' the owner, key and table id of its event row. ParseStorageFileName recovers these from paths
' laid out as owner/t<table>/key-prefix folders/key.ext. There are two ways to write.
' OpenFileStream in Write mode buffers in memory and stores the whole array on Commit.
' OpenWriteStream uploads while data is written and finishes on Commit or CommitWriteStream.
' Writes never change the path, so Commit returns the file name unchanged.
Imports mimevel.TinyS3Client
Imports mimevel.common.Exceptions

Friend Class clS3ArchiveStorageProvider
    Implements IArchiveStorageProvider
    Implements IStreamimgArchiveStorageProvider
    Implements IArchiveStorageFileInfoEx


    Private Shared moInstance As clS3ArchiveStorageProvider
    ''' <summary>
    ''' Created lazily, and TestConnection runs once on first creation; its result is not used here.
    ''' clS3OutputStream.Commit writes through this shared instance.
    ''' </summary>
    Public Shared ReadOnly Property Instance As clS3ArchiveStorageProvider
        Get
            If moInstance Is Nothing Then
                ReInitialize()
                moInstance.TestConnection()
            End If
            Return moInstance
        End Get
    End Property
    Friend Shared Sub ReInitialize()
        moInstance = New clS3ArchiveStorageProvider()
    End Sub

    Private s3Client As MimevelS3ArchiveFileStorage

    Public Sub New()
        Me.New(Settings.DBProps.ArchivePathS3.StringValue, Settings.DBProps.ArchiveStorageSecret.StringValue)
    End Sub

    Public Sub New(strS3Path As String, strS3Secret As String)
        If Not strS3Path.StartsWithCI("s3://") Then Throw New clLocalizedException("ArchivePath definiert kein S3-Storage!")
        Dim uri As New Uri(strS3Path.Replace("\", "/"))
        Dim strKey As String = uri.UserInfo
        Dim a = uri.Host.Split("."c, 2)
        Dim strBucket = a(0)
        Dim strUrl = a(1)
        s3Client = New MimevelS3ArchiveFileStorage(strUrl, strBucket, strKey, strS3Secret, Settings.DBProps.ArchiveStorageEncryptionKey.Value)
    End Sub

    Public Function TestConnection() As Boolean Implements IArchiveStorageProvider.TestConnection
        Return s3Client.TestConnection()
    End Function

    Public ReadOnly Property IsRealFilesystem As Boolean Implements IArchiveStorageProvider.IsRealFilesystem
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Uses the fixed path value, while FormatFinalStorageFileName builds on the raw StringValue.
    ''' </summary>
    Public ReadOnly Property DefaultArchivePath As String Implements IArchiveStorageProvider.DefaultArchivePath
        Get
            Return Settings.DBProps.ArchivePathS3.FixedPathValue
        End Get
    End Property

    Public ReadOnly Property ArchiveStorageType As mdPublicEnums.enArchiveStorageProvider Implements IArchiveStorageProvider.ArchiveStorageType
        Get
            Return mdPublicEnums.enArchiveStorageProvider.S3
        End Get
    End Property
    Public ReadOnly Property PathSeparatorChar As Char Implements IArchiveStorageProvider.PathSeparatorChar
        Get
            Return "/"c
        End Get
    End Property


    ''' <summary>
    ''' Buffers everything in memory, starting at 65536 bytes. Nothing is stored until Commit, which
    ''' uploads the whole array through WriteAllBytes.
    ''' </summary>
    Protected Class clS3OutputStream
        Inherits System.IO.MemoryStream

        Public FileName As String
        Private ReadOnly ridEvent As clRowIdentifier

        Public Sub New(strFilePath As String, ridEvent As clRowIdentifier)
            MyBase.New(65536)
            FileName = strFilePath
            Me.ridEvent = ridEvent
        End Sub

        Sub Commit()
            FileName = Instance.WriteAllBytes(FileName, ridEvent, Me.ToArray)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub
    End Class
    ''' <summary>
    ''' Forwards each Write straight to an upload opened in the constructor, so the file is never
    ''' held in memory as a whole. Commit must be the last call. It flushes, closes and releases the
    ''' upload and sets it to Nothing. After that, Write and Flush would fail, while Close and
    ''' Dispose skip the upload.
    ''' </summary>
    Public Class clDirectS3OutputStream
        Inherits mimevel.common.csharp.IOStream.WriteOnlyStreamBase
        Public FileName As String
        Private ReadOnly ridEvent As clRowIdentifier
        Private outputStream As MimevelS3ArchiveFileStorage.UploadStream

        Public Sub New(s3Client As MimevelS3ArchiveFileStorage, strFilePath As String, ridEvent As clRowIdentifier, compressData As Boolean, createDate As Date)
            MyBase.New()

            FileName = strFilePath
            If ridEvent Is Nothing Then ridEvent = Instance.ParseStorageFileName(strFilePath).EventRowId
            Me.ridEvent = ridEvent
            ' The upload is addressed by the row's owner, key and table id; the path and
            ' compressData are forwarded to the client.
            Me.outputStream = s3Client.BeginStoreFile(ridEvent.Owner, ridEvent.Key, ridEvent.TableID, strFilePath, compressData, Nothing)
        End Sub

        Public Sub Commit()
            outputStream.Flush()
            outputStream.Close()
            outputStream.Dispose()
            outputStream = Nothing
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            outputStream?.Dispose()
        End Sub

        Public Overrides Sub Flush()
            outputStream.Flush()
        End Sub
        Public Overrides Sub Close()
            outputStream?.Close()
            MyBase.Close()
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            outputStream.Write(buffer, offset, count)
        End Sub

        Public ReadOnly Property FileHash As String
            Get
                If Me Is Nothing Then Return Nothing
                ' Comes from the upload's file info; it is Nothing once Commit has released the
                ' upload.
                Return outputStream?.fileInfo?.GetFileHash()
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                If Me Is Nothing Then Return -1
                ' Returns -1 when no file info is available, which includes every call after
                ' Commit.
                Return If(outputStream?.fileInfo?.RealFileSize, -1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Write mode returns the buffering clS3OutputStream, which needs Commit. Read mode opens the
    ''' client's read stream for the row. Other modes throw NotSupportedException.
    ''' </summary>
    Public Function OpenFileStream(strFilePath As String, ridEvent As clRowIdentifier, mode As IO.FileAccess) As IO.Stream Implements IArchiveStorageProvider.OpenFileStream
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        If mode = IO.FileAccess.Write Then
            Return New clS3OutputStream(strFilePath, ridEvent)
        ElseIf mode = IO.FileAccess.Read Then
            Return s3Client.GetFileReadStream(ridEvent.Owner, ridEvent.Key, ridEvent.TableID)
        Else
            Throw New NotSupportedException("only Read and Write are allowed")
        End If
    End Function

    Public Function OpenReadStream(strFilePath As String, ridEvent As clRowIdentifier) As IO.Stream Implements IStreamimgArchiveStorageProvider.OpenReadStream
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Return s3Client.GetFileReadStream(ridEvent.Owner, ridEvent.Key, ridEvent.TableID)
    End Function

    Public Function OpenWriteStream(strFilePath As String, ridEvent As clRowIdentifier, compressData As Boolean) As IO.Stream Implements IStreamimgArchiveStorageProvider.OpenWriteStream
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        ' The streaming output must be finished with CommitWriteStream or Commit.
        Return New clDirectS3OutputStream(s3Client, strFilePath, ridEvent, compressData, Date.Now)
    End Function

    ''' <summary>
    ''' Accepts only clDirectS3OutputStream; DirectCast throws InvalidCastException for any other
    ''' stream.
    ''' </summary>
    Public Function CommitWriteStream(oStm As IO.Stream, strFilePath As String) As String Implements IStreamimgArchiveStorageProvider.CommitWriteStream
        Dim stm = DirectCast(oStm, clDirectS3OutputStream)
        stm.Commit()
        Return strFilePath
    End Function

    ''' <summary>
    ''' Stores the whole array under the row's owner, key and table id, stamped with the current
    ''' time.
    ''' </summary>
    Private Function WriteAllBytes(strFilePath As String, ridEvent As clRowIdentifier, bytes As Byte()) As String
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        s3Client.StoreFile(ridEvent.Owner, ridEvent.Key, ridEvent.TableID, bytes, strFilePath, Date.Now)
        Return strFilePath  ' sieht gleich aus, egal ob erstelldatum oder update.
    End Function

    Public Function AccessAsWindowsFile(strFilePath As String, ridEvent As clRowIdentifier) As clTemporaryFile Implements IArchiveStorageProvider.AccessAsWindowsFile
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim tmp = New clTemporaryFile(IO.Path.GetExtension(strFilePath), False)
        ' Fetches the complete file contents and writes them into a new temporary file with the
        ' same extension.
        Dim f = s3Client.GetFile(ridEvent.Owner, ridEvent.Key, ridEvent.TableID)
        IO.File.WriteAllBytes(tmp.Path, f.data)
        Return tmp
    End Function

    Public Function Exists(strFilePath As String, ridEvent As clRowIdentifier) As Boolean Implements IArchiveStorageProvider.Exists
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Return s3Client.Exists(ridEvent.Owner, ridEvent.Key, ridEvent.TableID)
    End Function

    Public Function FormatFinalStorageFileName(ridEvent As clRowIdentifier, Optional strSuffix As String = "", Optional strExtension As String = "") As String Implements IArchiveStorageProvider.FormatFinalStorageFileName
        ' Builds base/owner/t<table>/k[0..2]/k[2..4]/k[4..6]/key.ext, after turning backslashes
        ' into slashes and removing a trailing slash from the base. The key needs at least six
        ' characters or Substring throws. For example, owner O1, table XY, key ABCDEFGH and
        ' extension .pdf give .../O1/tXY/AB/CD/EF/ABCDEFGH.pdf.
        Return $"{Settings.DBProps.ArchivePathS3.StringValue.Replace("\", "/").TrimEnd("/"c)}/{ridEvent.Owner}/t{ridEvent.TableID}/{ridEvent.Key.Substring(0, 2)}/{ridEvent.Key.Substring(2, 2)}/{ridEvent.Key.Substring(4, 2)}/{ridEvent.Key}.{strExtension.TrimStart(".")}"
    End Function

    ''' <summary>
    ''' Reverses FormatFinalStorageFileName from the URI's absolute path. The path must have exactly
    ''' six segments, and the second must be three characters starting with t. So the table id must
    ''' have two characters and the configured base may add no path segments. The row identifier is
    ''' built from the file name without extension, the first segment and the t segment without its
    ''' t. Anything else throws MimevelException.
    ''' </summary>
    Public Function ParseStorageFileName(strFilename As String) As clArchiveStorageSpec Implements IArchiveStorageProvider.ParseStorageFileName
        Dim parts = New Uri(strFilename.Replace("\", "/")).AbsolutePath.Substring(1).Split("/"c)
        If parts.Length = 6 AndAlso parts(1).Length = 3 AndAlso parts(1)(0) = "t"c Then
            Dim lowName = IO.Path.GetFileNameWithoutExtension(parts(5))
            Return New clArchiveStorageSpec() With {.FileName = strFilename, .EventRowId = New clRowIdentifier(lowName, parts(0), parts(1).Substring(1)), .StorageProvider = Me}
        Else
            Throw New MimevelException("Could not parse s3 path " & strFilename)
        End If
    End Function

    Public Function GetFileSize(fileName As String, ridEvent As clRowIdentifier) As Long Implements IArchiveStorageProvider.GetFileSize
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(fileName).EventRowId
        Return s3Client.GetFileSize(ridEvent.Owner, ridEvent.Key, ridEvent.TableID)
    End Function

    Public Function GetFileHashAndSize(fileName As String, ridEvent As clRowIdentifier) As (String, Long?) Implements IArchiveStorageFileInfoEx.GetFileHashAndSize
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(fileName).EventRowId
        ' Hash and real size both come from a single GetFileInfo call.
        Dim f = s3Client.GetFileInfo(ridEvent.Owner, ridEvent.Key, ridEvent.TableID, True, True)
        Return (f.GetFileHash(), f.RealFileSize)
    End Function

    Public Sub DeleteFile(fileName As String, ridEvent As clRowIdentifier) Implements IArchiveStorageProvider.DeleteFile
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(fileName).EventRowId
        s3Client.DeleteFile(ridEvent.Owner, ridEvent.Key, ridEvent.TableID)
    End Sub

    ''' <summary>
    ''' Same .bak rule as in the ELO provider: a rename onto the same row with a .bak destination
    ''' appends ".bak" to the destination key before Move relocates the file.
    ''' </summary>
    Public Sub RenameTo(oSource As clArchiveStorageSpec, oDest As clArchiveStorageSpec) Implements IArchiveStorageProvider.RenameTo
        Dim rowsource = oSource.EventRowId
        Dim rowdest = oDest.EventRowId
        If rowdest.Key = rowsource.Key AndAlso rowdest.TableID = rowsource.TableID AndAlso rowdest.Owner = rowsource.Owner AndAlso IO.Path.GetExtension(oDest.FileName).TrimStart("."c) = "bak" Then
            rowdest.Key &= ".bak"
        End If
        s3Client.Move(rowsource.Owner, rowsource.Key, rowsource.TableID, rowdest.Owner, rowdest.Key, rowdest.TableID)
    End Sub

    ''' <summary>
    ''' Both stream types are committed and their FileName returned. For any other stream nothing is
    ''' stored and the given name comes back.
    ''' </summary>
    Public Function Commit(oStm As IO.Stream, strFilename As String) As String Implements IArchiveStorageProvider.Commit
        If TypeOf oStm Is clS3OutputStream Then
            DirectCast(oStm, clS3OutputStream).Commit()
            Return DirectCast(oStm, clS3OutputStream).FileName
        ElseIf TypeOf oStm Is clDirectS3OutputStream Then
            DirectCast(oStm, clDirectS3OutputStream).Commit()
            Return DirectCast(oStm, clDirectS3OutputStream).FileName
        End If
        Return strFilename ' sieht gleich aus, egal ob erstelldatum oder update.
    End Function

End Class
