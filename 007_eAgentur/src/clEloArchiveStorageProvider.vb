Imports mimevel.apiclient.elo
Imports mimevel.apiclient.elo.models
Imports mimevel.common.Exceptions
Public Class clEloArchiveStorageProvider
    Implements IArchiveStorageProvider

    ''' <summary>
    ''' These placeholders stand in for ids that ELO has not assigned yet. WriteAllBytes and
    ''' UpdateEloFileNames replace them with the returned guid and object id. Until then
    ''' ParseStorageFileName reports {OBJID} as the ExternalId.
    ''' </summary>
    Friend Const ELOGUIDPLACEHOLDER = "{GUID-GUID-GUID}"
    Friend Const ELOOBJIDPLACEHOLDER = "{OBJID}"

    Private Shared moInstance As clEloArchiveStorageProvider
    ''' <summary>
    ''' Created lazily from the settings, and TestConnection runs once at that point; its Boolean
    ''' result is not evaluated here. clEloOutputStream.Commit writes through this shared instance,
    ''' not through the provider that opened the stream.
    ''' </summary>
    Public Shared ReadOnly Property Instance As clEloArchiveStorageProvider
        Get
            If moInstance Is Nothing Then
                ReInitialize()
                moInstance.TestConnection()
            End If
            Return moInstance
        End Get
    End Property
    ''' <summary>
    ''' Builds a new instance from the current settings without testing the connection.
    ''' </summary>
    Friend Shared Sub ReInitialize()
        moInstance = New clEloArchiveStorageProvider()
    End Sub

    Private oEloClient As EloClient

    Public Sub New()
        Me.New(Settings.DBProps.ArchivePathElo.StringValue, Settings.DBProps.ArchiveStorageEloUsername.StringValue, Settings.DBProps.ArchiveStorageEloPassword.StringValue, Settings.DBProps.ArchiveStorageEloMaskname.StringValue)
    End Sub
    ''' <summary>
    ''' Only the URL prefix is validated; user, password and mask name go to EloClient unchecked.
    ''' </summary>
    Public Sub New(url As String, user As String, pass As String, defaultmask As String)
        If Not url.StartsWithCI("http") Then
            Throw New clLocalizedException("ArchivePath definiert keine Url zum ELO-Storage!")
        End If
        oEloClient = New EloClient(url, user, pass, defaultmask)
    End Sub
    Public Function TestConnection() As Boolean Implements IArchiveStorageProvider.TestConnection
        Return oEloClient.TestConnection()
    End Function


    Public ReadOnly Property IsRealFilesystem As Boolean Implements IArchiveStorageProvider.IsRealFilesystem
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ArchiveStorageType As mdPublicEnums.enArchiveStorageProvider Implements IArchiveStorageProvider.ArchiveStorageType
        Get
            Return mdPublicEnums.enArchiveStorageProvider.ELO
        End Get
    End Property
    Public ReadOnly Property PathSeparatorChar As Char Implements IArchiveStorageProvider.PathSeparatorChar
        Get
            Return "/"c
        End Get
    End Property


    ''' <summary>
    ''' The write stream keeps bytes in memory, starting with a capacity of 65536. Nothing reaches
    ''' ELO until Commit, so disposing the stream without Commit discards the data.
    ''' </summary>
    Friend Class clEloOutputStream
        Inherits System.IO.MemoryStream

        Public FileName As String
        Private ReadOnly ridEvent As clRowIdentifier

        Public Sub New(strFilePath As String, ridEvent As clRowIdentifier)
            MyBase.New(65536)
            FileName = strFilePath
            Me.ridEvent = ridEvent
        End Sub

        Sub Commit()
            ' FileName takes the path returned by WriteAllBytes, so after Commit it holds the real
            ' guid and object id. The provider's Commit returns this value.
            FileName = Instance.WriteAllBytes(FileName, ridEvent, Me.ToArray)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub
    End Class


    ''' <summary>
    ''' Write mode returns a buffering stream that must go through Commit. Read mode downloads the
    ''' whole document into a read-only MemoryStream. Any other mode throws NotSupportedException.
    ''' </summary>
    Public Function OpenFileStream(strFilePath As String, ridEvent As clRowIdentifier, mode As IO.FileAccess) As IO.Stream Implements IArchiveStorageProvider.OpenFileStream
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        If mode = IO.FileAccess.Write Then
            Return New clEloOutputStream(strFilePath, ridEvent)
        ElseIf mode = IO.FileAccess.Read Then
            ' This is the middle path segment: {OBJID} before the first upload, the ELO object id
            ' afterwards.
            Dim eloid = ParseStorageFileName(strFilePath).ExternalId
            Dim bytes As Byte()
            Try
                If eloid <> ELOOBJIDPLACEHOLDER Then
                    bytes = oEloClient.DownloadDocByEloObjId(eloid)
                Else
                    ' Wenn der dateiname noch nicht den finalen Wert hat (also mit der eloid), dann müssen wir den neuesten Stand an Abfragen, da diese Arbeitsfassungen sonst sichtbar wären!
                    bytes = oEloClient.DownloadDocByMimevelId(ridEvent.WebFullID)
                End If
            Catch ex As Exception
                ' Wenn der dateiname ein placeholder war oder die eloid nicht mehr existiert (also mit der eloid), dann müssen wir den neuesten Stand an Abfragen, da diese Arbeitsfassungen sonst sichtbar wären!
                bytes = oEloClient.DownloadDocByMimevelId(ridEvent.WebFullID)
            End Try
            Return New IO.MemoryStream(bytes, False)
        Else
            Throw New NotSupportedException("only Read and Write are allowed")
        End If
    End Function

    Private Function WriteAllBytes(strFilePath As String, ridEvent As clRowIdentifier, bytes As Byte()) As String
        Dim dest = ParseStorageFileName(strFilePath)
        If ridEvent Is Nothing Then ridEvent = dest.EventRowId
        Dim retValue As String
        If IsNotEmpty(dest.ExternalId) AndAlso (dest.ExternalId <> ELOOBJIDPLACEHOLDER) Then
            ' wir updaten das aktuelle file
            Dim ids = oEloClient.UpdateDoc(ridEvent.WebFullID, bytes, strFilePath, "")
            ' This placeholder path is used only when ELO answers with a different object id. It
            ' rebuilds the event's standard file name with the original extension, so both new ids
            ' can be inserted.
            Dim newfileName = FormatFinalStorageFileName(ridEvent, "", New clFileName(strFilePath).Extension)
            If ids.Item2 <> dest.ExternalId Then
                mdLogger.LogError("EloArchiveProvider", String.Format("different eloid after write allbytes (old:{0} - new:{1})", dest.ExternalId, ids.Item2), Nothing)
                retValue = newfileName.Replace(ELOGUIDPLACEHOLDER, ids.Item1).Replace(ELOOBJIDPLACEHOLDER, ids.Item2)
            Else
                ' When the object id is unchanged, a finalized path has no placeholders left, so
                ' the Replace calls return it as it is.
                retValue = strFilePath.Replace(ELOGUIDPLACEHOLDER, ids.Item1).Replace(ELOOBJIDPLACEHOLDER, ids.Item2)
            End If
        Else
            ' wir hängen eine neue version an
            Dim ids = oEloClient.UploadDoc(ridEvent.WebFullID, bytes, strFilePath, "")
            retValue = strFilePath.Replace(ELOGUIDPLACEHOLDER, ids.Item1).Replace(ELOOBJIDPLACEHOLDER, ids.Item2)
        End If
        Return retValue  ' the new actual filepath
    End Function

    ''' <summary>
    ''' Downloads the document by file name and event web id into a new temporary file with the same
    ''' extension.
    ''' </summary>
    Public Function AccessAsWindowsFile(strFilePath As String, ridEvent As clRowIdentifier) As clTemporaryFile Implements IArchiveStorageProvider.AccessAsWindowsFile
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim tmp = New clTemporaryFile(IO.Path.GetExtension(strFilePath), False)
        Dim bytes = oEloClient.DownloadDocByFilename(strFilePath, ridEvent.WebFullID)
        IO.File.WriteAllBytes(tmp.Path, bytes)
        Return tmp
    End Function

    ''' <summary>
    ''' A numeric ExternalId is checked directly: a returned sord counts as existing only if its
    ''' document version has an extension and a download URL. A placeholder id, or a numeric id that
    ''' yields no sord, falls back to a search by the event web id, where any hit means True.
    ''' </summary>
    Public Function Exists(strFilePath As String, ridEvent As clRowIdentifier) As Boolean Implements IArchiveStorageProvider.Exists
        Dim dest = ParseStorageFileName(strFilePath)
        If (ridEvent Is Nothing) Then ridEvent = dest.EventRowId
        If IsNumeric(dest.ExternalId) Then
            Dim info = oEloClient.CheckoutSord(dest.ExternalId)
            If info.result.sord IsNot Nothing Then
                Return IsNotEmpty(info.result.sord.docVersion?.ext) AndAlso IsNotEmpty(info.result.sord.docVersion?.fileData?.stream?.url)
            End If
        End If
        Dim result = oEloClient.FindFirstSords(ridEvent.WebFullID)
        If result.result.sords Is Nothing OrElse result.result.sords.Count = 0 Then Return False
        Return True
    End Function

    Public ReadOnly Property DefaultArchivePath As String Implements IArchiveStorageProvider.DefaultArchivePath
        Get
            Return $"elodms://{ELOGUIDPLACEHOLDER}/{ELOOBJIDPLACEHOLDER}"
        End Get
    End Property
    Public Function FormatFinalStorageFileName(ridEvent As clRowIdentifier, Optional strSuffix As String = "", Optional strExtension As String = "") As String Implements IArchiveStorageProvider.FormatFinalStorageFileName
        Return $"{DefaultArchivePath}/{ridEvent.WebFullID}.{strExtension.TrimStart(".")}"
    End Function

    Public Function ParseStorageFileName(strUrl As String) As clArchiveStorageSpec Implements IArchiveStorageProvider.ParseStorageFileName
        If Not strUrl.StartsWithCI("elodms://") Then Throw New MimevelException("invalid elo path " & strUrl)
        Dim parts = strUrl.Substring(9).Split("/"c, StringSplitOptions.RemoveEmptyEntries).ToList()
        If parts.Count = 3 Then
            Dim lowName = IO.Path.GetFileNameWithoutExtension(parts(parts.Count - 1))
            Return New clArchiveStorageSpec() With {.FileName = strUrl, .EventRowId = clRowIdentifier.DeSerializeWebFullID(lowName), .StorageProvider = Me, .ExternalId = parts(1)}
        Else
            Throw New MimevelException("Could not parse elo path " & strUrl)
        End If
    End Function

    ''' <summary>
    ''' Gets the size by downloading the current document through the event web id; if no data comes
    ''' back, the size is 0.
    ''' </summary>
    Public Function GetFileSize(strFilePath As String, ridEvent As clRowIdentifier) As Long Implements IArchiveStorageProvider.GetFileSize
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim bytes = oEloClient.DownloadDocByMimevelId(ridEvent.WebFullID)
        If bytes Is Nothing Then Return 0
        Return bytes.Length
    End Function

    ''' <summary>
    ''' Deletes by event web id alone; the ids in the path are not consulted.
    ''' </summary>
    Public Sub DeleteFile(strFilePath As String, ridEvent As clRowIdentifier) Implements IArchiveStorageProvider.DeleteFile
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        oEloClient.DeleteDoc(ridEvent.WebFullID)
    End Sub
    ''' <summary>
    ''' If both specs name the same row and the destination file ends in .bak, ".bak" is appended to
    ''' the destination key so the two web ids differ. ChangeID then re-keys the ELO document from
    ''' the source web id to the destination web id.
    ''' </summary>
    Public Sub RenameTo(oSource As clArchiveStorageSpec, oDest As clArchiveStorageSpec) Implements IArchiveStorageProvider.RenameTo
        Dim rowsource = oSource.EventRowId
        Dim rowdest = oDest.EventRowId
        If rowdest.Key = rowsource.Key AndAlso rowdest.TableID = rowsource.TableID AndAlso rowdest.Owner = rowsource.Owner AndAlso IO.Path.GetExtension(oDest.FileName).TrimStart("."c) = "bak" Then
            rowdest.Key &= ".bak"
        End If
        oEloClient.ChangeID(rowsource.WebFullID, rowdest.WebFullID)
    End Sub


    ''' <summary>
    ''' Only a clEloOutputStream is uploaded, and its finalized path is returned. For any other
    ''' stream nothing is written and the given path comes back unchanged.
    ''' </summary>
    Friend Function Commit(oStm As IO.Stream, strFilePath As String) As String Implements IArchiveStorageProvider.Commit
        If TypeOf oStm Is clEloOutputStream Then
            DirectCast(oStm, clEloOutputStream).Commit()
            Return DirectCast(oStm, clEloOutputStream).FileName
        End If
        Return strFilePath
    End Function

    ''' <summary>
    ''' True when CheckPath yields a value; bAutoCreate is passed on to CheckPath.
    ''' </summary>
    Public Function DMSCheckPath(strPath As String, Optional bAutoCreate As Boolean = False) As Boolean
        Dim path = oEloClient.CheckPath(strPath, bAutoCreate)
        Return path.HasValue
    End Function


    ''' <summary>
    ''' This method and the two DMS methods that follow resolve the object id through DMSGetObjId.
    ''' They return Nothing or False when no document is found.
    ''' </summary>
    Public Function DMSGetMetadata(strFilePath As String, ridEvent As clRowIdentifier) As Dictionary(Of String, String)
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim objid = DMSGetObjId(strFilePath, ridEvent)
        If String.IsNullOrEmpty(objid) Then Return Nothing
        Return oEloClient.GetMetaData(objid)
    End Function

    Public Function DMSUpdateMetadata(strFilePath As String, ridEvent As clRowIdentifier, dict As Dictionary(Of String, String)) As Boolean
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim objid = DMSGetObjId(strFilePath, ridEvent)
        If String.IsNullOrEmpty(objid) Then Return False
        Return oEloClient.UpdateMetaData(objid, dict)
    End Function

    Public Function DMSGetPath(strFilePath As String, ridEvent As clRowIdentifier) As String
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim objid = DMSGetObjId(strFilePath, ridEvent)
        If String.IsNullOrEmpty(objid) Then Return Nothing
        Return oEloClient.GetPath(objid)
    End Function

    ''' <summary>
    ''' The target folder is resolved with auto-create enabled. The move counts as successful when
    ''' MoveSord reports a result greater than zero.
    ''' </summary>
    Public Function DMSMoveFile(strFilePath As String, ridEvent As clRowIdentifier, strNewPath As String) As Boolean
        If ridEvent Is Nothing Then ridEvent = ParseStorageFileName(strFilePath).EventRowId
        Dim objid = DMSGetObjId(strFilePath, ridEvent)
        If String.IsNullOrEmpty(objid) Then Return False
        Return oEloClient.MoveSord(objid, oEloClient.CheckPath(strNewPath, True).Value.ToString()).result > 0
    End Function

    ''' <summary>
    ''' Selects rows whose 7Q801 path still carries both placeholders, followed by Settings.UID and
    ''' '+'. For each such row ELO is searched by the row's web id. On a hit, the first sord's guid
    ''' and id are written into 7Q801; rows without a hit keep their placeholders.
    ''' </summary>
    Public Sub UpdateEloFileNames(oDataBlock As clDataBlock)
        Dim oQuery As clSQLQueryNew = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
        oQuery.Where.AddSimplePart("7Q801", "elodms://" + ELOGUIDPLACEHOLDER + "/" + ELOOBJIDPLACEHOLDER + "/" + Settings.UID + "+%", mdPublicEnums.enClause_Operator.Clause_Like)
        Dim bulk As clRowObjectsBulk = New clRowObjectsBulk()

        For Each row In oQuery.GetRowDataList(oDataBlock)
            Dim response = oEloClient.FindFirstSords(row.WebFullID)
            If response.result.sords IsNot Nothing AndAlso response.result.sords.Count > 0 Then
                row.SetFieldData("7Q801", row.FieldData("7Q801", Nothing).ValueString.Replace(ELOGUIDPLACEHOLDER, response.result.sords.First.guid).Replace(ELOOBJIDPLACEHOLDER, MakeText(response.result.sords.First.id)), False)
            End If
        Next
        bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
    End Sub


    ''' <summary>
    ''' A numeric ExternalId is returned unchanged. Otherwise the first ELO search hit for the event
    ''' web id supplies the id, and Nothing means no document was found.
    ''' </summary>
    Private Function DMSGetObjId(strFilePath As String, ridEvent As clRowIdentifier) As String
        Dim dest = ParseStorageFileName(strFilePath)
        If ridEvent Is Nothing Then ridEvent = dest.EventRowId
        If IsNumeric(dest.ExternalId) Then Return dest.ExternalId
        Dim response = oEloClient.FindFirstSords(ridEvent.WebFullID)
        If response.result.sords IsNot Nothing AndAlso response.result.sords.Count > 0 Then
            Return response.result.sords.First.id.ToString
        End If
        Return Nothing
    End Function
End Class
