' Stores archive files as documents on an Easy archive server through EasyArchiveClient, which is
' addressed by the event's WebFullID. An easydms name is split by ParseStorageFileName into a
' document reference and the event row taken from its file name. Most members use that event row
' when no ridEvent is passed. Writing goes through clEasyOutputStream, which buffers the bytes in
' memory. Commit then uploads or updates the document and returns the final name, which holds the
' server's ids instead of the placeholders. The shared Instance is built from the database
' settings and tests the connection once when it is created.
Imports mimevel.apiclient.easyArchive
Imports mimevel.common.Exceptions

''' <summary>
''' Archivspeicher im Easy-Archiv (Server per Einstellung ArchivePathEasy). Dateinamen haben die
''' Form easydms://{Dokumentreferenz}/{Anhang-ID}/{WebFullID}.{Erweiterung}; solange ein Dokument
''' noch nicht hochgeladen ist, stehen Platzhalter für Referenz und Anhang.
''' </summary>
Public Class clEasyArchiveStorageProvider
    Implements IArchiveStorageProvider

    ''' <summary>
    ''' WriteAllBytes treats this value in the first path segment as "not yet uploaded" and uploads
    ''' a new document.
    ''' </summary>
    Friend Const EASYDOCPLACEHOLDER = "{DOCREF}"
    Friend Const EASYATTACHMENTPLACEHOLDER = "{ATTACHMENT}"
    Private Const PREFIX = "easydms://"

    ''' <summary>
    ''' Created on first access, which is also the only place where TestConnection runs.
    ''' </summary>
    Private Shared moInstance As clEasyArchiveStorageProvider
    Public Shared ReadOnly Property Instance As clEasyArchiveStorageProvider
        Get
            If moInstance Is Nothing Then
                moInstance = New clEasyArchiveStorageProvider()
                moInstance.TestConnection()
            End If
            Return moInstance
        End Get
    End Property

    Private ReadOnly oEasyClient As EasyArchiveClient

    Public Sub New()
        Me.New(Settings.DBProps.ArchivePathEasy.StringValue, Settings.DBProps.ArchiveStorageEasyUsername.StringValue, Settings.DBProps.ArchiveStorageEasyPassword.StringValue, Settings.DBProps.ArchiveStorageEasyStore.StringValue)
    End Sub

    Public Sub New(url As String, user As String, pass As String, store As String)
        ' Only a URL starting with "http" (so also "https") is accepted, and anything else stops
        ' construction with a localized exception.
        If Not url.StartsWithCI("http") Then
            Throw New clLocalizedException("ArchivePathEasy definiert keine Url zum Easy-Archiv!")
        End If
        oEasyClient = New EasyArchiveClient(url, user, pass, store)
    End Sub

    Public Function TestConnection() As Boolean Implements IArchiveStorageProvider.TestConnection
        Return oEasyClient.TestConnection()
    End Function

    Public ReadOnly Property IsRealFilesystem As Boolean Implements IArchiveStorageProvider.IsRealFilesystem
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ArchiveStorageType As mdPublicEnums.enArchiveStorageProvider Implements IArchiveStorageProvider.ArchiveStorageType
        Get
            Return mdPublicEnums.enArchiveStorageProvider.EASY
        End Get
    End Property

    Public ReadOnly Property PathSeparatorChar As Char Implements IArchiveStorageProvider.PathSeparatorChar
        Get
            Return "/"c
        End Get
    End Property

    ''' <summary>Puffert die geschriebenen Daten; Commit lädt sie hoch und setzt den endgültigen Dateinamen.</summary>
    Friend Class clEasyOutputStream
        Inherits System.IO.MemoryStream

        ''' <summary>
        ''' Holds the requested path until Commit, then the final name returned by the upload.
        ''' </summary>
        Public FileName As String
        Private ReadOnly ridEvent As clRowIdentifier
        Private ReadOnly oProvider As clEasyArchiveStorageProvider

        Public Sub New(oProvider As clEasyArchiveStorageProvider, strFilePath As String, ridEvent As clRowIdentifier)
            ' 64 KiB is only the starting capacity, and the buffer grows with the data written.
            MyBase.New(65536)
            Me.oProvider = oProvider
            FileName = strFilePath
            Me.ridEvent = ridEvent
        End Sub

        Sub Commit()
            ' The whole buffer is sent in one call, so nothing reaches the server before Commit.
            FileName = oProvider.WriteAllBytes(FileName, ridEvent, Me.ToArray)
        End Sub
    End Class

    Public Function OpenFileStream(strFilePath As String, ridEvent As clRowIdentifier, mode As IO.FileAccess) As IO.Stream Implements IArchiveStorageProvider.OpenFileStream
        ' Without ridEvent the path must be a valid three-part easydms name, or
        ' ParseStorageFileName throws.
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        If mode = IO.FileAccess.Write Then
            Return New clEasyOutputStream(Me, strFilePath, ridEvent)
        ElseIf mode = IO.FileAccess.Read Then
            ' Reading downloads the whole document into a read-only memory stream. Modes other
            ' than Read and Write, such as ReadWrite, throw.
            Return New IO.MemoryStream(oEasyClient.DownloadDocByFilename(strFilePath, ridEvent.WebFullID), False)
        Else
            Throw New NotSupportedException("only Read and Write are allowed")
        End If
    End Function

    Private Function WriteAllBytes(strFilePath As String, ridEvent As clRowIdentifier, bytes As Byte()) As String
        Dim dest = ParseStorageFileName(strFilePath)
        If ridEvent Is Nothing Then ridEvent = dest.EventRowId
        Dim ids As Tuple(Of String, String)
        If IsNotEmpty(dest.ExternalId) AndAlso dest.ExternalId <> EASYDOCPLACEHOLDER Then
            ids = oEasyClient.UpdateDoc(ridEvent.WebFullID, bytes, strFilePath, "")
        Else
            ids = oEasyClient.UploadDoc(ridEvent.WebFullID, bytes, strFilePath, "")
        End If
        Return $"{PREFIX}{ids.Item1}/{ids.Item2}/{IO.Path.GetFileName(strFilePath)}"
    End Function

    Public Function AccessAsWindowsFile(strFilePath As String, ridEvent As clRowIdentifier) As clTemporaryFile Implements IArchiveStorageProvider.AccessAsWindowsFile
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        ' The temporary file gets the same extension as the archive name, so programs chosen by
        ' extension can open it. The caller owns the returned file.
        Dim tmp = New clTemporaryFile(IO.Path.GetExtension(strFilePath), False)
        IO.File.WriteAllBytes(tmp.Path, oEasyClient.DownloadDocByFilename(strFilePath, ridEvent.WebFullID))
        Return tmp
    End Function

    Public Function Exists(strFilePath As String, ridEvent As clRowIdentifier) As Boolean Implements IArchiveStorageProvider.Exists
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        ' Existence is decided only by the event's WebFullID, and the reference and attachment in
        ' the path are not checked.
        Return oEasyClient.FindItemByMimevelId(ridEvent.WebFullID) IsNot Nothing
    End Function

    Public ReadOnly Property DefaultArchivePath As String Implements IArchiveStorageProvider.DefaultArchivePath
        Get
            Return $"{PREFIX}{EASYDOCPLACEHOLDER}/{EASYATTACHMENTPLACEHOLDER}"
        End Get
    End Property

    Public Function FormatFinalStorageFileName(ridEvent As clRowIdentifier, Optional strSuffix As String = "", Optional strExtension As String = "") As String Implements IArchiveStorageProvider.FormatFinalStorageFileName
        Return $"{DefaultArchivePath}/{ridEvent.WebFullID}.{strExtension.TrimStart(".")}"
    End Function

    Public Function ParseStorageFileName(strUrl As String) As clArchiveStorageSpec Implements IArchiveStorageProvider.ParseStorageFileName
        If Not strUrl.StartsWithCI(PREFIX) Then Throw New MimevelException("invalid easy path " & strUrl)
        Dim parts = strUrl.Substring(PREFIX.Length).Split("/"c, StringSplitOptions.RemoveEmptyEntries).ToList()
        If parts.Count <> 3 Then Throw New MimevelException("Could not parse easy path " & strUrl)
        Return New clArchiveStorageSpec() With {.FileName = strUrl, .EventRowId = clRowIdentifier.DeSerializeWebFullID(IO.Path.GetFileNameWithoutExtension(parts(2))), .StorageProvider = Me, .ExternalId = parts(0)}
    End Function

    Public Function GetFileSize(strFilePath As String, ridEvent As clRowIdentifier) As Long Implements IArchiveStorageProvider.GetFileSize
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        ' The size is found by downloading the whole document, and no data counts as 0.
        Dim bytes = oEasyClient.DownloadDocByFilename(strFilePath, ridEvent.WebFullID)
        Return If(bytes Is Nothing, 0, bytes.Length)
    End Function

    Public Sub DeleteFile(strFilePath As String, ridEvent As clRowIdentifier) Implements IArchiveStorageProvider.DeleteFile
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        oEasyClient.DeleteDocument(ridEvent.WebFullID)
    End Sub

    Public Sub RenameTo(oSource As clArchiveStorageSpec, oDest As clArchiveStorageSpec) Implements IArchiveStorageProvider.RenameTo
        ' Renaming changes only the id that the server knows the document by, from the source
        ' event's WebFullID to the destination's.
        oEasyClient.ChangeID(oSource.EventRowId.WebFullID, oDest.EventRowId.WebFullID)
    End Sub

    Friend Function Commit(oStm As IO.Stream, strFilePath As String) As String Implements IArchiveStorageProvider.Commit
        ' Only streams opened here for writing are uploaded. Any other stream leaves the path as
        ' given. Callers must keep the returned name, because it replaces the placeholders.
        If TypeOf oStm Is clEasyOutputStream Then
            DirectCast(oStm, clEasyOutputStream).Commit()
            Return DirectCast(oStm, clEasyOutputStream).FileName
        End If
        Return strFilePath
    End Function
End Class
