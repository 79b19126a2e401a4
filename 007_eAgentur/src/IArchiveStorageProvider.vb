' Abstracts where archive files are stored. A provider opens streams, checks existence, reads
' sizes, deletes and renames files, each addressed by a path plus a row identifier, and it reports
' whether it is backed by a real file system. Callers that need a Windows file get a
' clTemporaryFile from AccessAsWindowsFile.
Imports System.IO

''' <summary>
''' Optionales Hilfs-Interface, um Hash und Dateigröße einer Datei abzurufen.
''' </summary>
Public Interface IArchiveStorageFileInfoEx
    ''' <summary>
    ''' Returns hash and size together as a tuple; nSize is a nullable Long, so the size can be
    ''' absent.
    ''' </summary>
    Function GetFileHashAndSize(ByVal strFilePath As String, ByVal ridEvent As clRowIdentifier) As (strHash As String, nSize As Long?)
End Interface

Public Interface IArchiveStorageProvider

    ReadOnly Property IsRealFilesystem As Boolean
    ReadOnly Property ArchiveStorageType As enArchiveStorageProvider
    ReadOnly Property DefaultArchivePath As String
    ReadOnly Property PathSeparatorChar As Char

    Function TestConnection() As Boolean
    Function OpenFileStream(ByVal strFilePath As String, ridEvent As clRowIdentifier, mode As FileAccess) As Stream

    Function AccessAsWindowsFile(ByVal strFilePath As String, ridEvent As clRowIdentifier) As clTemporaryFile
    Function Exists(ByVal strFilePath As String, ridEvent As clRowIdentifier) As Boolean

    Function FormatFinalStorageFileName(ridEvent As clRowIdentifier, Optional strSuffix As String = "", Optional strExtension As String = "") As String

    ''' <summary>
    ''' Returns the same clArchiveStorageSpec type that RenameTo takes for both its source and its
    ''' destination.
    ''' </summary>
    Function ParseStorageFileName(strFilePath As String) As clArchiveStorageSpec

    Function GetFileSize(ByVal strFilePath As String, ridEvent As clRowIdentifier) As Long
    Sub DeleteFile(ByVal strFilePath As String, ridEvent As clRowIdentifier)

    Sub RenameTo(ByVal oSource As clArchiveStorageSpec, ByVal oDest As clArchiveStorageSpec)
    Function Commit(ByVal oStm As Stream, ByVal strFilePath As String) As String
End Interface
