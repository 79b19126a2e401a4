''' <summary>
''' Maps archive storage onto the local Windows file system, where every storage path is an ordinary
''' file path and the event row identifier is ignored except when naming new files. A shared
''' instance is exposed alongside a public constructor. Data is written through OpenFileStream,
''' which first creates the target folder, and Commit then returns the path unchanged because the
''' bytes already sit in their final place. FormatFinalStorageFileName builds names under a monthly
''' subfolder of the configured archive path, and ParseStorageFileName turns such a path back into a
''' spec bound to this provider.
''' </summary>
Friend Class clWindowsFileSystemArchiveStorageProvider
  Implements IArchiveStorageProvider

  Private Shared _Instance As IArchiveStorageProvider = New clWindowsFileSystemArchiveStorageProvider()
  Public Shared ReadOnly Property Instance As IArchiveStorageProvider
    Get
      Return _Instance
    End Get
  End Property

  Public Sub New()

  End Sub

  Public ReadOnly Property IsRealFilesystem As Boolean Implements IArchiveStorageProvider.IsRealFilesystem
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property ArchiveStorageType As mdPublicEnums.enArchiveStorageProvider Implements IArchiveStorageProvider.ArchiveStorageType
    Get
      Return mdPublicEnums.enArchiveStorageProvider.WindowsFileSystem
    End Get
  End Property

  Public ReadOnly Property PathSeparatorChar As Char Implements IArchiveStorageProvider.PathSeparatorChar
    Get
      Return System.IO.Path.DirectorySeparatorChar
    End Get
  End Property

  Public ReadOnly Property DefaultArchivePath As String Implements IArchiveStorageProvider.DefaultArchivePath
    Get
      Return Settings.DBProps.ArchivePath.FixedPathValue
    End Get
  End Property


#Region "Windows-Dateisystem"

  Function OpenFileStream(strFilePath As String, ridEvent As clRowIdentifier, mode As IO.FileAccess) As System.IO.Stream Implements IArchiveStorageProvider.OpenFileStream
    If mode = System.IO.FileAccess.Read Then
      ' Opens an existing file only. FileShare.ReadWrite lets other handles keep reading or
      ' writing the file while it is open.
      Return New System.IO.FileStream(strFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
    ElseIf mode = System.IO.FileAccess.Write Then
      EnsureDirExists(System.IO.Path.GetDirectoryName(strFilePath))
      ' FileMode.Create truncates an existing file. The handle is opened ReadWrite even though
      ' Write was requested, and FileShare.None locks out other access until the caller disposes
      ' the stream.
      Return New System.IO.FileStream(strFilePath, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
    Else
      ' Any other mode, including FileAccess.ReadWrite, is rejected.
      Throw New mimevel.common.Exceptions.MimevelException("Invalid FileAccessMode " & mode)
    End If
  End Function
  Private Sub EnsureDirExists(strDir As String)
    If Not DirExist(strDir) Then
      System.IO.Directory.CreateDirectory(strDir)
    End If
  End Sub

  Function AccessAsWindowsFile(strFilePath As String, ridEvent As clRowIdentifier) As clTemporaryFile Implements IArchiveStorageProvider.AccessAsWindowsFile
    Return clTemporaryFile.CreateFromFile(strFilePath, False)
  End Function

  Function Exists(strFilePath As String, ridEvent As clRowIdentifier) As Boolean Implements IArchiveStorageProvider.Exists
    Return System.IO.File.Exists(strFilePath)
  End Function

  ''' <summary>
  ''' There is no remote endpoint to reach, so the check always reports success.
  ''' </summary>
  Function TestConnection() As Boolean Implements IArchiveStorageProvider.TestConnection
    Return True
  End Function

  Public Function FormatFinalStorageFileName(ridEvent As clRowIdentifier, Optional strSuffix As String = "", Optional strExtension As String = "") As String Implements IArchiveStorageProvider.FormatFinalStorageFileName
    ' The folder is the archive path plus a six-digit year-and-month subfolder taken from today,
    ' ending in a separator.
    Dim strFolder As String = System.IO.Path.Combine(Settings.DBProps.ArchivePath.Value, Today.ToString("yyyyMM")) & System.IO.Path.DirectorySeparatorChar
    ' If the check fails, callers receive an empty string rather than an exception.
    If CheckPath(strFolder, True) Then
      ' The folder plus the beautified "key_suffix" is cut to 200 characters before the extension
      ' is added, so the extension survives truncation. A leading dot is stripped, so ".pdf" and
      ' "pdf" both yield ".pdf".
      Return Left(strFolder & BeautifyName(ridEvent.Key & "_" & strSuffix), 200) & "." & If(strExtension.StartsWith("."c), strExtension.Remove(0, 1), strExtension)
    Else
      Return String.Empty
    End If
  End Function

  Public Function ParseStorageFileName(strFilePath As String) As clArchiveStorageSpec Implements IArchiveStorageProvider.ParseStorageFileName
    ' A plain path carries no event id, so EventRowId stays Nothing.
    Return New clArchiveStorageSpec With {.FileName = FixPath(strFilePath), .EventRowId = Nothing, .StorageProvider = Me}
  End Function

  Function GetFileSize(strFilePath As String, ridEvent As clRowIdentifier) As Long Implements IArchiveStorageProvider.GetFileSize
    Return New IO.FileInfo(strFilePath).Length
  End Function

  Sub DeleteFile(strFilePath As String, ridEvent As clRowIdentifier) Implements IArchiveStorageProvider.DeleteFile
    System.IO.File.Delete(strFilePath)
  End Sub

  Sub RenameTo(oSource As clArchiveStorageSpec, oDest As clArchiveStorageSpec) Implements IArchiveStorageProvider.RenameTo
    ' File.Move throws if the destination file already exists.
    System.IO.File.Move(oSource.FileName, oDest.FileName)
  End Sub

  Function Commit(oStm As IO.Stream, strFilePath As String) As String Implements IArchiveStorageProvider.Commit
    ' The stream already wrote to the final path, so nothing is moved or flushed here.
    Return strFilePath
  End Function

#End Region

End Class
