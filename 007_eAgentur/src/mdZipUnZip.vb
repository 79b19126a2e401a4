' Reads, writes and extracts zip archives with SharpZipLib and gzip-compresses single files with
' the framework's GZipStream. Source paths go through ReadSource, which reads from disk when the
' file exists and otherwise from clArchiveStorage, and finished archives are stored through
' clArchiveStorage. EntryName normalises entry names when writing, matching and extracting. The
' dictionary and path overloads of StreamZip return an unfinished ZipOutputStream, which
' WriteZipFile finishes before storing the bytes; the clZipFileEntry overload finishes itself.
' Extraction reads every entry into memory before any file is written.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Zip- und GZip-Hilfen: Archive lesen, schreiben und entpacken (SharpZipLib).
''' Einträge werden mit "/" benannt; ein "\" in einem Namen gilt als Trenner.
''' </summary>
Public Module mdZipUnZip

    ''' <summary>Eine Datei für StreamZip; FileAlias ist ihr Name im Archiv.</summary>
    Public MustInherit Class clZipFileEntry
        ''' <summary>
        ''' Passed through EntryName by StreamZip, so backslashes here become "/" in the archive.
        ''' </summary>
        Public Property FileAlias As String
        ''' <summary>
        ''' Called once per entry while the archive is written, so the whole content is held in
        ''' memory.
        ''' </summary>
        Public MustOverride Function GetData() As Byte()
    End Class

    ''' <summary>Eine Datei aus dem Dateisystem oder Archivspeicher.</summary>
    Public Class clZipFilePathEntry
        Inherits clZipFileEntry
        Public Property Filename As String

        Public Overrides Function GetData() As Byte()
            Return ReadSource(Filename)
        End Function
    End Class

    Private Function ReadSource(strPath As String) As Byte()
        ' A file on disk wins; only a path that does not exist locally is looked up in archive
        ' storage, after FixPath.
        If File.Exists(strPath) Then Return File.ReadAllBytes(strPath)
        Return clArchiveStorage.ReadAllBytes(FixPath(strPath))
    End Function

    Private Function EntryName(strName As String) As String
        ' Replacing first and trimming after matters: "\docs\a.xml" becomes "/docs/a.xml" and then
        ' "docs/a.xml". The other way round would keep the leading backslash as a slash.
        Return strName.Replace("\"c, "/"c).TrimStart("/"c)
    End Function

    ''' <summary>Alle Dateien eines Archivs (Name → Inhalt); mit strEntry nur dieser Eintrag.</summary>
    Public Function GetZipContents(oStream As Stream, Optional strEntry As String = Nothing) As Dictionary(Of String, Byte())
        Dim dictResult As New Dictionary(Of String, Byte())
        If oStream Is Nothing Then Return dictResult
        Using oZip As New ZipFile(oStream)
            For Each oEntry As ZipEntry In oZip
                If Not oEntry.IsFile Then Continue For
                ' Both sides are normalised and compared ignoring case, so strEntry "Docs\A.xml"
                ' matches the entry "docs/a.xml". If nothing matches, the result is empty.
                If strEntry IsNot Nothing AndAlso Not EntryName(oEntry.Name).Equals(EntryName(strEntry), StringComparison.OrdinalIgnoreCase) Then Continue For
                Using oEntryStream = oZip.GetInputStream(oEntry), oBuffer As New MemoryStream
                    oEntryStream.CopyTo(oBuffer)
                    ' The key is the raw entry name, not the normalised one. A later entry with
                    ' the same raw name overwrites an earlier one.
                    dictResult(oEntry.Name) = oBuffer.ToArray()
                End Using
            Next
        End Using
        Return dictResult
    End Function

    Public Function GetZipContents(strZipFile As String) As Dictionary(Of String, Byte())
        ' ZipFile needs a seekable stream, so the whole archive is first loaded into a
        ' MemoryStream.
        Using oStream As New MemoryStream(ReadSource(strZipFile))
            Return GetZipContents(oStream)
        End Using
    End Function

    ''' <summary>Liest die Einträge der Reihe nach aus einem (auch nicht suchbaren) Stream.</summary>
    Public Function GetZipContentStreamEntries(oStream As Stream, Optional strPassword As String = Nothing) As Dictionary(Of String, Byte())
        Dim dictResult As New Dictionary(Of String, Byte())
        ' IsStreamOwner False leaves the caller's stream open when this reader is disposed. A
        ' Nothing password reads unencrypted entries.
        Using oZip As New ZipInputStream(oStream) With {.Password = strPassword, .IsStreamOwner = False}
            Dim oEntry = oZip.GetNextEntry()
            While oEntry IsNot Nothing
                If oEntry.IsFile Then
                    Using oBuffer As New MemoryStream
                        ' CopyTo stops at the end of the current entry, so each buffer holds
                        ' exactly one file.
                        oZip.CopyTo(oBuffer)
                        dictResult(oEntry.Name) = oBuffer.ToArray()
                    End Using
                End If
                oEntry = oZip.GetNextEntry()
            End While
        End Using
        Return dictResult
    End Function

    Private Sub PutEntry(oZip As ZipOutputStream, strName As String, arrData As Byte())
        ' The name is normalised, and the size is known up front because the whole content is
        ' already in arrData.
        oZip.PutNextEntry(New ZipEntry(EntryName(strName)) With {.DateTime = Now, .Size = arrData.Length})
        oZip.Write(arrData, 0, arrData.Length)
        oZip.CloseEntry()
    End Sub

    Private Function OpenZip(oOutput As Stream, strPassword As String) As ZipOutputStream
        ' IsStreamOwner False means that disposing the zip stream finishes the archive but leaves
        ' oOutput open for the caller to read.
        Dim oZip As New ZipOutputStream(oOutput) With {.IsStreamOwner = False}
        ' A password is set only when IsNotEmpty accepts it; otherwise entries are written
        ' unencrypted.
        If IsNotEmpty(strPassword) Then oZip.Password = strPassword
        Return oZip
    End Function

    ''' <summary>
    ''' Schreibt die Dateien (Name im Archiv → Inhalt) in oOutput. Der Aufrufer schließt das
    ''' Archiv mit Finish/Close ab.
    ''' </summary>
    Public Function StreamZip(oOutput As Stream, dictFiles As Dictionary(Of String, Byte()), Optional strPassword As String = Nothing) As ZipOutputStream
        ' Nothing is finished here. The central directory is written only by Finish or by
        ' disposing the returned stream.
        Dim oZip = OpenZip(oOutput, strPassword)
        For Each kvp In dictFiles
            PutEntry(oZip, kvp.Key, kvp.Value)
        Next
        Return oZip
    End Function

    ''' <summary>Wie oben, die Werte sind Pfade der Quelldateien.</summary>
    Public Function StreamZip(oOutput As Stream, dictFiles As Dictionary(Of String, String), Optional strPassword As String = Nothing) As ZipOutputStream
        ' Every source file is read into memory before the first entry is written.
        Return StreamZip(oOutput, dictFiles.ToDictionary(Function(kvp) kvp.Key, Function(kvp) ReadSource(kvp.Value)), strPassword)
    End Function

    ''' <summary>
    ''' Zippt die Daten aus oData (als "data.xml", falls angegeben) und alle Dateien in einen
    ''' MemoryStream.
    ''' </summary>
    Public Function StreamZip(oData As Stream, oFiles As IEnumerable(Of clZipFileEntry)) As MemoryStream
        Dim oResult As New MemoryStream
        Using oZip = OpenZip(oResult, Nothing)
            ' When oData is given, "data.xml" is always the first entry, ahead of the files.
            If oData IsNot Nothing Then
                Using oBuffer As New MemoryStream
                    oData.CopyTo(oBuffer)
                    PutEntry(oZip, "data.xml", oBuffer.ToArray())
                End Using
            End If
            If oFiles IsNot Nothing Then
                For Each oFile In oFiles
                    PutEntry(oZip, oFile.FileAlias, oFile.GetData())
                Next
            End If
            ' Finish writes the central directory. The returned stream is left positioned at its
            ' end, so readers must rewind it.
            oZip.Finish()
        End Using
        Return oResult
    End Function

    Private Sub WriteZipFile(strZipFile As String, dictFiles As Dictionary(Of String, Byte()), strPassword As String)
        Using oBuffer As New MemoryStream
            Using oZip = StreamZip(oBuffer, dictFiles, strPassword)
                ' Finish must run before ToArray, or the stored bytes would lack the central
                ' directory.
                oZip.Finish()
            End Using
            clArchiveStorage.WriteAllBytes(strZipFile, oBuffer.ToArray())
        End Using
    End Sub

    ''' <summary>Packt eine Datei unter ihrem Dateinamen in ein Archiv.</summary>
    Public Sub SimpleZip(strZipFile As String, strSourceFile As String, Optional bDeleteSource As Boolean = False, Optional strPassword As String = Nothing)
        ' Only the file name becomes the entry name, so "C:\in\a.txt" is stored as "a.txt".
        SimpleZip(strZipFile, New Dictionary(Of String, String) From {{Path.GetFileName(strSourceFile), strSourceFile}}, bDeleteSource, strPassword)
    End Sub

    ''' <summary>Packt Dateien (Name im Archiv → Pfad) in ein Archiv.</summary>
    Public Sub SimpleZip(strZipFile As String, dictFiles As Dictionary(Of String, String), Optional bDeleteSource As Boolean = False, Optional strPassword As String = Nothing)
        WriteZipFile(strZipFile, dictFiles.ToDictionary(Function(kvp) kvp.Key, Function(kvp) ReadSource(kvp.Value)), strPassword)
        ' Sources are deleted only after the archive was stored. An exception while zipping skips
        ' deletion.
        If bDeleteSource Then
            For Each strSource In dictFiles.Values
                File.Delete(strSource)
            Next
        End If
    End Sub

    ''' <summary>Packt Inhalte (Name im Archiv → Daten) in ein Archiv.</summary>
    Public Sub SimpleZip(strZipFile As String, dictFiles As Dictionary(Of String, Byte()), Optional strPassword As String = Nothing)
        WriteZipFile(strZipFile, dictFiles, strPassword)
    End Sub

    Private Function GZip(arrData As Byte()) As Byte()
        Using oBuffer As New MemoryStream
            ' The inner Using must close the GZipStream first, because closing writes the final
            ' block and trailer. leaveOpen True keeps oBuffer usable for ToArray.
            Using oGZip As New Compression.GZipStream(oBuffer, Compression.CompressionMode.Compress, True)
                oGZip.Write(arrData, 0, arrData.Length)
            End Using
            Return oBuffer.ToArray()
        End Using
    End Function

    Public Sub SimpleGZip(strTargetFile As String, strSourceFile As String)
        ' The whole source is compressed in memory and stored in one write.
        clArchiveStorage.WriteAllBytes(strTargetFile, GZip(ReadSource(strSourceFile)))
    End Sub

    ''' <summary>Speichert die gepackte Archivdatei von oSource unter der Archivdatei von oTarget.</summary>
    Public Sub SimpleGZip(oTarget As clFile, oSource As clFile)
        SimpleGZip(oTarget.File, oSource.File)
    End Sub

    ''' <summary>
    ''' Entpackt ein Archiv nach strTargetDir. Einträge, die nicht geschrieben werden können, kommen
    ''' in colFailedFiles (falls angegeben), sonst wird der Fehler weitergegeben.
    ''' </summary>
    Public Sub SimpleUnZip(oStream As Stream, strTargetDir As String, strPassword As String, colFailedFiles As List(Of String), bIgnorePaths As Boolean, bSkipExisting As Boolean)
        For Each kvp In GetZipContentStreamEntries(oStream, strPassword)
            ' For the entry "sub\x.txt" and strTargetDir "C:\out", bIgnorePaths gives
            ' "C:\out\x.txt"; otherwise it gives "C:\out\sub\x.txt" with the platform separator.
            Dim strTarget = Path.Combine(strTargetDir, If(bIgnorePaths, Path.GetFileName(EntryName(kvp.Key)), EntryName(kvp.Key).Replace("/"c, Path.DirectorySeparatorChar)))
            If bSkipExisting AndAlso File.Exists(strTarget) Then Continue For
            Try
                ' Parent folders are created first so that nested entries can be written.
                Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                File.WriteAllBytes(strTarget, kvp.Value)
            Catch ex As Exception When colFailedFiles IsNot Nothing
                colFailedFiles.Add(strTarget)
            End Try
        Next
    End Sub

    Public Sub SimpleUnZip(strZipFile As String, strTargetDir As String, strPassword As String, colFailedFiles As List(Of String), bIgnorePaths As Boolean, bSkipExisting As Boolean)
        ' The archive is fully loaded into memory before it is read entry by entry.
        Using oStream As New MemoryStream(ReadSource(strZipFile))
            SimpleUnZip(oStream, strTargetDir, strPassword, colFailedFiles, bIgnorePaths, bSkipExisting)
        End Using
    End Sub

End Module
