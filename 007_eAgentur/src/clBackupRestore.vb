' Exports database tables into a zip archive as one XML entry per table and owner, and reads such
' archives back into the database. CreateBackupList, Backup and the two test-system creators all
' pass their parts to WriteBackup. WriteBackup queries each part, stores the CREATE TABLE
' statement and an optional diff marker as extended properties of the table, and then anonymises
' or encrypts the entry. For restoring, clRestore turns entry names back into parts, and
' RestoreBackup uses those extended properties to recreate a table, replace an owner's rows or
' merge differential rows by key. The time of the last export for each target is kept in a global
' setting, which CreateDiffPatchForTestSystem reads before exporting and writes afterwards.
Imports System.Data.Common
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Backup und Wiederherstellung von Tabellen in einer Zip-Datei. Je Teil (Tabelle und Besitzer)
''' ein Eintrag "TabellenID_Besitzer.xml" mit den Zeilen und dem Schema der Tabelle; bei einem
''' verschlüsselten Backup ist der Eintrag mit dem Passwort verschlüsselt (".aes"), bei einem
''' anonymisierten sind die Felder aus FieldsToAnonymise überschrieben. Die Aktualisierungen für
''' Testsysteme enthalten nur die Zeilen, die seit einem Zeitpunkt geändert oder gelöscht wurden.
''' </summary>
Public Class clBackupRestore

    ''' <summary>
    ''' Chooses how WriteBackup treats every entry: enAnonymised writes plain XML with the
    ''' configured fields overwritten, and enEncrypted writes AES-encrypted XML without anonymising.
    ''' Neither value writes unanonymised plain text.
    ''' </summary>
    Public Enum enBackupType
        enAnonymised
        enEncrypted
    End Enum

    ''' <summary> Protokoll- und Löschtabellen: Anmeldungen, Gelöschte, Log, Systemlog, Schnittstellen-Log. </summary>
    Public Shared ReadOnly LogTableIDs As String() = {"44", "94", "9C", "9F", "C8"}

    ''' <summary>
    ''' Contents entry holding the reason, the time, the type and one line per part; it is written
    ''' last and only on request, and clRestore skips it because its name does not end in .xml.
    ''' </summary>
    Private Const ContentsFileName As String = "Inhalt.txt"
    Private Const EncryptedExtension As String = ".aes"
    ''' <summary>
    ''' Keys of extended properties written into each table's XML schema: RestoreBackup runs the
    ''' CreateTable value when recreating a table, and treats the mere presence of the Diff key as
    ''' marking a differential part.
    ''' </summary>
    Private Const PropCreateTable As String = "CreateTable"
    Private Const PropDiff As String = "Diff"

    ''' <summary>
    ''' One table and owner pair; Checked starts as True, so a freshly built list backs up every
    ''' part unless the user unticks some.
    ''' </summary>
    Public Class BackupPart
        Public Property Checked As Boolean = True
        Public Property TableID As String
        Public Property Table As String
        Public Property Owner As String
        Public Property Count As Long
        ''' <summary> Geschätzte Größe in KB. </summary>
        Public Property DataSize As Double

        Friend ReadOnly Property EntryName As String
            Get
                ' Entry name without the encryption suffix, e.g. table "9E" and owner "01" give
                ' "9E_01.xml"; diff parts have an empty owner and give "9E_.xml", which clRestore
                ' reads back as an empty owner.
                Return TableID & "_" & Owner & ".xml"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Part found in an existing archive; ZipEntryName keeps the full entry path so ReadPart can
    ''' reopen it, and Encrypted records the ".aes" suffix.
    ''' </summary>
    Public Class RestorePart
        Inherits BackupPart
        Public Property Encrypted As Boolean
        Friend ZipEntryName As String
    End Class

    ''' <summary> Ein zum Einspielen geöffnetes Backup. </summary>
    Public Class clRestore
        Public ReadOnly FileName As String
        Public ReadOnly Parts As New clBindingListView(Of BackupPart)
        ''' <summary>
        ''' Must be set before ReadPart is called on an encrypted part; RestoreBackup asks for it
        ''' only while it is Nothing.
        ''' </summary>
        Public Password As String
        ''' <summary>
        ''' Stays open for the object's lifetime so parts can be read one by one later; Close
        ''' releases the file.
        ''' </summary>
        Private moZip As ZipArchive

        Friend Sub New(strFileName As String)
            FileName = strFileName
            moZip = ZipFile.OpenRead(strFileName)
            For Each oEntry In moZip.Entries
                Dim strName = oEntry.Name
                Dim bEncrypted = strName.EndsWith(EncryptedExtension, StringComparison.OrdinalIgnoreCase)
                ' The suffix is stripped first so that the .xml test below also accepts encrypted
                ' entries.
                If bEncrypted Then strName = strName.Substring(0, strName.Length - EncryptedExtension.Length)
                ' Entries not ending in .xml or containing no underscore, such as the contents
                ' file, are skipped.
                If Not strName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) OrElse Not strName.Contains("_") Then Continue For
                strName = strName.Substring(0, strName.Length - 4)
                ' Splits at the first underscore, so an owner may contain underscores itself:
                ' "9E_A_B.xml" gives table "9E" and owner "A_B".
                Dim nSep = strName.IndexOf("_"c)
                ' DataSize is the uncompressed entry length in KB; for encrypted entries this is
                ' the length of the encrypted text.
                Dim oPart As New RestorePart With {.TableID = strName.Substring(0, nSep), .Owner = strName.Substring(nSep + 1), .Encrypted = bEncrypted,
                                                   .ZipEntryName = oEntry.FullName, .DataSize = oEntry.Length / 1024}
                ' Table IDs unknown to TableMap still become parts, with Table left empty.
                If TableMap.ContainsKey(oPart.TableID) Then oPart.Table = TableMap(oPart.TableID).SQLTableName
                Parts.Add(oPart)
            Next
        End Sub

        ''' <summary>
        ''' Reads the whole entry as text, decrypts it with Password when the part is encrypted, and
        ''' loads it with its embedded schema, so the extended properties written by WriteBackup
        ''' come back with the table.
        ''' </summary>
        Friend Function ReadPart(oPart As RestorePart) As DataTable
            Dim strXml As String
            Using oReader As New StreamReader(moZip.GetEntry(oPart.ZipEntryName).Open())
                strXml = oReader.ReadToEnd()
            End Using
            If oPart.Encrypted Then strXml = clCryptoAPI.DecryptSymmetricAes(strXml, Password)
            Dim dt As New DataTable
            dt.ReadXml(New StringReader(strXml))
            Return dt
        End Function

        Public Sub Close()
            ' Can be called more than once; after it, ReadPart can no longer open entries.
            If moZip IsNot Nothing Then moZip.Dispose()
            moZip = Nothing
        End Sub
    End Class

    Public Shared Function GetBackupFileName() As String
        ' Name built from the local time to the second, so two backups started within the same
        ' second get the same name.
        Return "Backup_" & Now.ToString("yyyyMMdd_HHmmss") & ".zip"
    End Function

    Public Shared Function MakeLastPatchExportDatePrefixParameterName(strTarget As String) As String
        ' Name of the setting that holds the last export time for one target; SaveDiffPatchTime
        ' writes it and CreateDiffPatchForTestSystem reads it.
        Return "LastPatchExportDate_" & strTarget
    End Function

    Public Shared Sub SaveDiffPatchTime(strTarget As String, dTime As Date)
        ' Stored as a global setting in the sortable "s" format (yyyy-MM-ddTHH:mm:ss), which drops
        ' fractions of a second.
        Settings.SaveDBSetting(MakeLastPatchExportDatePrefixParameterName(strTarget), dTime.ToString("s"), False, True, clSettings.enSettingType.enGlobalSetting, "System")
    End Sub

    Public Shared Function GetBackupInfoFromFile(strFileName As String) As clRestore
        ' The returned object keeps the zip file open until its Close is called.
        Return New clRestore(strFileName)
    End Function

    ''' <summary>
    ''' Ein Teil je Tabelle und Besitzer mit Zeilenzahl; die Größe der Tabelle wird nach den
    ''' Zeilen auf die Besitzer verteilt.
    ''' </summary>
    Public Shared Function CreateBackupList(DataBlock As clDataBlock, oProgress As clProgressCallback, bWithSize As Boolean) As clBindingListView(Of BackupPart)
        Dim oList As New clBindingListView(Of BackupPart)
        Dim oExec = DataBlock.ExecLayer
        For Each oTable In TableMap.Values.ToList
            oProgress?.Increment(1, oTable.SQLTableName)
            ' Tables without an owner field are never listed, so they are not part of a backup
            ' made from this list.
            If oTable.OwnerField Is Nothing Then Continue For
            ' One result row per distinct owner value, holding that owner's row count; if the
            ' query returns Nothing, the table is skipped.
            Dim dt = oExec.ExecuteDataTable("SELECT " & oTable.OwnerField.RealFieldName & ", COUNT(*) FROM " & oTable.SQLTableName & " GROUP BY " & oTable.OwnerField.RealFieldName, Nothing, Nothing, False)
            If dt Is Nothing Then Continue For
            Dim lTotal As Long = dt.Rows.Cast(Of DataRow).Sum(Function(r) MakeLong(r(1)))
            ' The size query runs only when sizes are requested and the table has rows; otherwise
            ' every part gets 0.
            Dim dTableKB As Double = If(bWithSize AndAlso lTotal > 0, GetTableSizeKB(oExec, oTable.SQLTableName), 0)
            For Each oRow As DataRow In dt.Rows
                Dim lCount = MakeLong(oRow(1))
                Dim oPart As New BackupPart With {.TableID = oTable.TableID, .Table = oTable.SQLTableName, .Owner = MakeText(oRow(0)), .Count = lCount,
                                                  .DataSize = If(lTotal > 0, dTableKB * lCount / lTotal, 0)}
                oList.Add(oPart)
            Next
        Next
        Return oList
    End Function

    Private Shared Function GetTableSizeKB(oExec As clExecLayer, strTable As String) As Double
        If DBLayer.Postgres Then
            ' Size in KB including indexes: on Postgres, the total relation size of the
            ' lower-cased table name in bytes divided by 1024.
            Return MakeDouble(oExec.ExecuteScalar(clDBLayer.cstrNoReplace & "SELECT pg_total_relation_size(to_regclass(lower(@t))) / 1024.0", {DBLayer.NewParameter("t", strTable)}))
        End If
        ' Otherwise, the SQL Server reserved pages times 8, since each page there is 8 KB.
        Return MakeDouble(oExec.ExecuteScalar("SELECT SUM(reserved_page_count) * 8 FROM sys.dm_db_partition_stats WHERE object_id = OBJECT_ID(@t)", {DBLayer.NewParameter("t", strTable)}))
    End Function

    ''' <summary> Schreibt die angehakten Teile der Liste in die Zip-Datei. </summary>
    Public Shared Sub Backup(DataBlock As clDataBlock, strReason As String, eType As enBackupType, strFileName As String, oParts As IEnumerable(Of BackupPart),
                             bCreateContentsFile As Boolean, strPassword As String, oProgress As clProgressCallback)
        ' Only checked parts are written, with no since-date, so each part exports all rows of its
        ' owner.
        WriteBackup(DataBlock.ExecLayer, strReason, eType, strFileName, oParts.Where(Function(p) p.Checked), Nothing, bCreateContentsFile, strPassword, oProgress)
    End Sub

    ''' <summary>
    ''' Vollständige Sicherung aller Tabellen außer arrExcludeTableIDs für ein Testsystem; die
    ''' folgenden Aktualisierungen bauen auf ihr auf.
    ''' </summary>
    Public Shared Sub CreateInitialBackupForTestSystem(DataBlock As clDataBlock, oProgress As clProgressCallback, strTarget As String, strFileName As String,
                                                       bAnonymised As Boolean, strPassword As String, arrExcludeTableIDs As String())
        ' Lists all owned tables without sizes, minus the excluded IDs; no contents file is
        ' written for this backup.
        Dim oParts = CreateBackupList(DataBlock, oProgress, False).Where(Function(p) arrExcludeTableIDs Is Nothing OrElse Not p.TableID.IsAnyOf(arrExcludeTableIDs))
        WriteBackup(DataBlock.ExecLayer, "Initial backup for target " & strTarget, If(bAnonymised, enBackupType.enAnonymised, enBackupType.enEncrypted), strFileName, oParts.ToList, Nothing, False, strPassword, oProgress)
    End Sub

    ''' <summary>
    ''' Aktualisierung für das Ziel-System strTarget (Batchjob): seit dem dort gespeicherten Zeitpunkt,
    ''' ohne gespeicherten Zeitpunkt eine vollständige Sicherung. Der Zeitpunkt wird vor dem Export
    ''' genommen und danach gespeichert.
    ''' </summary>
    Public Shared Sub CreateDiffPatchForTestSystem(DataBlock As clDataBlock, oProgress As clProgressCallback, strTarget As String, strFileName As String,
                                                   bAnonymised As Boolean, strPassword As String, arrExcludeTableIDs As String(), arrIncludeTableIDs As String())
        ' The time is taken before exporting, so rows changed during the export are picked up
        ' again by the next patch; restoring a diff deletes by key before inserting, so such
        ' repeated rows are replaced.
        Dim dNow = Now
        ' Without a stored setting this is Nothing, which leads to the full initial backup.
        Dim dSince = MakedateNullable(Settings.LoadDBSetting(MakeLastPatchExportDatePrefixParameterName(strTarget), Nothing, False))
        If dSince.HasValue Then
            CreateDiffPatchForTestSystem(DataBlock, oProgress, "Differential backup for target " & strTarget & " since " & dSince.Value, dSince.Value, strFileName, bAnonymised, strPassword, arrExcludeTableIDs, arrIncludeTableIDs)
        Else
            ' The initial backup path applies only arrExcludeTableIDs; arrIncludeTableIDs is not
            ' used there.
            CreateInitialBackupForTestSystem(DataBlock, oProgress, strTarget, strFileName, bAnonymised, strPassword, arrExcludeTableIDs)
        End If
        ' Saved only after the export returns; if the export throws, the old time stays and the
        ' next run covers the same span again.
        SaveDiffPatchTime(strTarget, dNow)
    End Sub

    ''' <summary>
    ''' Die seit dSince geänderten Zeilen jeder Tabelle mit Änderungs- oder Anlagedatum, und die seit
    ''' dann gelöschten (Config_DL_Deleted), je Tabelle ein Teil über alle Besitzer.
    ''' </summary>
    Public Shared Sub CreateDiffPatchForTestSystem(DataBlock As clDataBlock, oProgress As clProgressCallback, strReason As String, dSince As Date, strFileName As String,
                                                   bAnonymised As Boolean, strPassword As String, arrExcludeTableIDs As String(), arrIncludeTableIDs As String())
        Dim oParts As New List(Of BackupPart)
        For Each oTable In TableMap.Values.ToList
            ' An excluded ID wins over an included one, and an include list of Nothing admits
            ' every table.
            If arrExcludeTableIDs IsNot Nothing AndAlso oTable.TableID.IsAnyOf(arrExcludeTableIDs) Then Continue For
            If arrIncludeTableIDs IsNot Nothing AndAlso Not oTable.TableID.IsAnyOf(arrIncludeTableIDs) Then Continue For
            ' Only tables with a date column to filter on become parts; the empty owner makes
            ' WriteBackup select across all owners, and Count stays 0.
            If GetDiffDateField(oTable) IsNot Nothing Then oParts.Add(New BackupPart With {.TableID = oTable.TableID, .Table = oTable.SQLTableName, .Owner = ""})
        Next
        WriteBackup(DataBlock.ExecLayer, strReason, If(bAnonymised, enBackupType.enAnonymised, enBackupType.enEncrypted), strFileName, oParts, dSince, False, strPassword, oProgress)
    End Sub

    ''' <summary>
    ''' Picks the column compared with dSince: a fixed field for table "94", otherwise the
    ''' modification date, else the creation date. Tables that have only a creation date therefore
    ''' export new rows but not later updates to old rows.
    ''' </summary>
    Private Shared Function GetDiffDateField(oTable As TableMap.Entry) As FieldMap.Entry
        If oTable.TableID = "94" Then Return FieldMap("94903")
        If oTable.ContainsModifiedColumns Then Return oTable.ModifiedField
        If oTable.ContainsCreatedColumns Then Return oTable.CreatedField
        Return Nothing
    End Function

    Private Shared Sub WriteBackup(oExec As clExecLayer, strReason As String, eType As enBackupType, strFileName As String, oParts As IEnumerable(Of BackupPart),
                                   dSince As Date?, bCreateContentsFile As Boolean, strPassword As String, oProgress As clProgressCallback)
        Dim oContents As New Text.StringBuilder
        ' The contents file starts with the reason, then the time in ISO form and the name of the
        ' backup type.
        oContents.AppendLine(strReason).AppendLine(Now.ToString("s") & " " & eType.ToString)
        ' The fields to anonymise come from a comma-separated list of field IDs in the DB
        ' properties; IDs unknown to FieldMap are dropped, so "B0804, ZZ" keeps only "B0804" when
        ' ZZ is not a known field.
        Dim arrAnonymise = Settings.DBProps.FieldsToAnonymise.Value.Split(","c).Select(Function(s) s.Trim).Where(Function(s) FieldMap.ContainsKey(s)).ToArray
        ' Create mode opens the file with FileMode.CreateNew, so an existing file of that name
        ' makes this call throw.
        Using oZip = ZipFile.Open(strFileName, ZipArchiveMode.Create)
            For Each oPart In oParts
                Dim oTable = TableMap(oPart.TableID)
                ' "WHERE 1 = 1" lets each optional condition below be appended with AND.
                Dim strSQL = "SELECT * FROM " & oTable.SQLTableName & " WHERE 1 = 1"
                Dim lstParams As New List(Of DbParameter)
                ' An empty owner, as in diff parts, selects the rows of all owners.
                If IsNotEmpty(oPart.Owner) Then
                    strSQL &= " AND " & oTable.OwnerField.RealFieldName & " = @Owner"
                    lstParams.Add(DBLayer.NewParameter("Owner", oPart.Owner))
                End If
                If dSince.HasValue Then
                    strSQL &= " AND " & GetDiffDateField(oTable).RealFieldName & " >= @Since"
                    lstParams.Add(DBLayer.NewParameter("Since", dSince.Value))
                End If
                Dim dt = oExec.ExecuteDataTable(strSQL, lstParams, Nothing, True)
                ' WriteXml with a schema needs a table name, and the name is read back along with
                ' the schema.
                dt.TableName = oTable.SQLTableName
                ' Stored with the data so that restoring with enDropTable can recreate the table
                ' exactly as it was defined at backup time.
                dt.ExtendedProperties(PropCreateTable) = oExec.GetDBFunctions().GetCreateTableStatement(oTable.SQLTableName, False, Nothing)
                If dSince.HasValue Then dt.ExtendedProperties(PropDiff) = "1"
                ' Only the anonymised fields that belong to this part's table are passed on.
                If eType = enBackupType.enAnonymised Then Anonymise(dt, arrAnonymise.Where(Function(s) FieldMap(s).TableID = oPart.TableID))

                Dim oWriter As New StringWriter
                dt.WriteXml(oWriter, XmlWriteMode.WriteSchema)
                Dim strXml = oWriter.ToString
                ' Encryption covers the whole XML, schema included; the entry name then gets
                ' ".aes" appended after ".xml".
                If eType = enBackupType.enEncrypted Then strXml = clCryptoAPI.EncryptSymmetricAes(strXml, strPassword)
                Using oStream As New StreamWriter(oZip.CreateEntry(oPart.EntryName & If(eType = enBackupType.enEncrypted, EncryptedExtension, "")).Open())
                    oStream.Write(strXml)
                End Using
                ' One tab-separated contents line per part: ID, owner, table and the number of
                ' rows actually exported.
                oContents.AppendLine(oPart.TableID & vbTab & oPart.Owner & vbTab & oTable.SQLTableName & vbTab & dt.Rows.Count)
                ' Progress moves by the listed count plus 5, so diff parts and empty parts still
                ' advance it.
                oProgress?.Increment(oPart.Count + 5, oTable.SQLTableName)
                oProgress?.FireItemFinished(oPart, oTable.SQLTableName, Nothing, Nothing)
            Next
            If bCreateContentsFile Then
                Using oStream As New StreamWriter(oZip.CreateEntry(ContentsFileName).Open())
                    oStream.Write(oContents.ToString)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Wie clAddress.Anonymise: Vor- und Nachname behalten den ersten Buchstaben, Texte ohne Format
    ''' werden zu zehn x, alle anderen Felder geleert.
    ''' </summary>
    Private Shared Sub Anonymise(dt As DataTable, oFieldIDs As IEnumerable(Of String))
        For Each strFieldID In oFieldIDs
            Dim oCol = dt.Columns(FieldMap(strFieldID).RealFieldName)
            ' Fields whose column is not in the result are skipped.
            If oCol Is Nothing Then Continue For
            For Each oRow As DataRow In dt.Rows
                If IsOneOf(strFieldID, "B0804", "B0805") Then
                    ' Keeps the first character and pads with x to ten characters: "Abc" becomes
                    ' "Axxxxxxxxx", and an empty value becomes "xxxxxxxxxx".
                    oRow(oCol) = Left(MakeText(oRow(oCol)), 1).PadRight(10, "x"c)
                ElseIf oCol.DataType Is GetType(String) AndAlso IsEmpty(FieldMap(strFieldID).FieldFormat) Then
                    oRow(oCol) = "xxxxxxxxxx"
                Else
                    ' Every remaining field, such as numbers, dates or formatted text, is set to
                    ' DBNull.
                    oRow(oCol) = DBNull.Value
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Spielt die angehakten Teile ein und gibt die Zahl der Zeilen zurück, -1 wenn das Passwort nicht
    ''' eingegeben wurde. Ein vollständiger Teil ersetzt die Zeilen seines Besitzers, mit enDropTable
    ''' wird die Tabelle zuvor so angelegt, wie sie im Backup steht; eine Aktualisierung ersetzt die
    ''' Zeilen mit demselben Schlüssel und löscht die als gelöscht gemeldeten.
    ''' </summary>
    Public Shared Function RestoreBackup(oExec As clExecLayer, oOwner As IWin32Window, oRestore As clRestore,
                                         eDeleteStyle As clExecLayer.clDBFunctions.enDeleteStyle?) As Long
        ' The cast relies on clRestore, which adds only RestorePart items to Parts.
        Dim oParts = oRestore.Parts.BaseList.Where(Function(p) p.Checked).Cast(Of RestorePart).ToList
        ' Asks for the password only when at least one checked part is encrypted and none is set
        ' yet.
        If oParts.Any(Function(p) p.Encrypted) AndAlso oRestore.Password Is Nothing Then
            Dim oFrm As New frmEnterPassword(_T("Bitte geben Sie das Passwort ein", Nothing))
            ' Cancelling the dialog returns -1 before anything in the database is changed.
            If oFrm.ShowDialog(oOwner) <> DialogResult.OK Then Return -1
            oRestore.Password = oFrm.GetPassword
        End If
        Dim lRecords As Long = 0
        For Each oPart In oParts
            Dim dt = oRestore.ReadPart(oPart)
            Dim oTable = TableMap(oPart.TableID)
            Dim bDiff = dt.ExtendedProperties.ContainsKey(PropDiff)
            ' Drops the table and recreates it from the CREATE statement stored in the part,
            ' before the part's rows are inserted.
            If eDeleteStyle.HasValue AndAlso eDeleteStyle.Value = clExecLayer.clDBFunctions.enDeleteStyle.enDropTable Then
                oExec.Execute("DROP TABLE " & oTable.SQLTableName, False)
                oExec.Execute(MakeText(dt.ExtendedProperties(PropCreateTable)), True)
            ElseIf Not bDiff Then
                DeleteRows(oExec, oTable, Nothing, oPart.Owner)
            End If
            For Each oRow As DataRow In dt.Rows
                ' Diff rows replace existing rows: the row with the same key, and the same owner
                ' where the table has one, is deleted before the insert.
                If bDiff Then DeleteRows(oExec, oTable, oRow(oTable.KeyField.RealFieldName), If(oTable.OwnerField Is Nothing, Nothing, MakeText(oRow(oTable.OwnerField.RealFieldName))))
                ' Inserts every column of the backup table with positional parameters @p0, @p1, …,
                ' so each column must exist under the same name in the target table.
                Dim arrCols = dt.Columns.Cast(Of DataColumn).ToArray
                oExec.ExecuteWithParametersNoTrace("INSERT INTO " & oTable.SQLTableName & " (" & String.Join(", ", arrCols.Select(Function(c) c.ColumnName)) & ") VALUES (" &
                                                   String.Join(", ", arrCols.Select(Function(c) "@p" & c.Ordinal)) & ")",
                                                   arrCols.Select(Function(c) DBLayer.NewParameter("p" & c.Ordinal, oRow(c))).ToList, True)
                ' Eine gelöschte Zeile des Quellsystems wird auch hier gelöscht.
                If bDiff AndAlso oPart.TableID = "94" AndAlso TableMap.ContainsKey(MakeText(oRow(FieldMap("94001").RealFieldName))) Then
                    ' Rows of table "94" name a source table (94001), a key (94002) and an owner
                    ' (94999); that referenced row is deleted after the "94" row itself has been
                    ' inserted.
                    DeleteRows(oExec, TableMap(MakeText(oRow(FieldMap("94001").RealFieldName))), oRow(FieldMap("94002").RealFieldName), MakeText(oRow(FieldMap("94999").RealFieldName)))
                End If
                ' Counts inserted rows, including the "94" rows; rows deleted along the way are
                ' not counted.
                lRecords += 1
            Next
        Next
        Return lRecords
    End Function

    ''' <summary>
    ''' A key of Nothing deletes all rows of the owner; an empty owner, or a table without an owner
    ''' field, drops the owner condition, so with neither key nor owner the whole table is emptied.
    ''' </summary>
    Private Shared Sub DeleteRows(oExec As clExecLayer, oTable As TableMap.Entry, oKey As Object, strOwner As String)
        Dim strSQL = "DELETE FROM " & oTable.SQLTableName & " WHERE 1 = 1"
        Dim lstParams As New List(Of DbParameter)
        If oKey IsNot Nothing Then
            strSQL &= " AND " & oTable.KeyField.RealFieldName & " = @Key"
            lstParams.Add(DBLayer.NewParameter("Key", oKey))
        End If
        If IsNotEmpty(strOwner) AndAlso oTable.OwnerField IsNot Nothing Then
            strSQL &= " AND " & oTable.OwnerField.RealFieldName & " = @Owner"
            lstParams.Add(DBLayer.NewParameter("Owner", strOwner))
        End If
        oExec.ExecuteWithParametersNoTrace(strSQL, lstParams, True)
    End Sub

    ''' <summary> Spielt eine Aktualisierung für ein Testsystem ganz ein. </summary>
    Public Shared Sub ApplyDiffPatchForTestSystem(DataBlock As clDataBlock, oProgress As clProgressCallback, strFileName As String, strPassword As String)
        ' Opened here and closed in the Finally block, so the zip file is released even when
        ' restoring throws.
        Dim oRestore = GetBackupInfoFromFile(strFileName)
        Try
            oRestore.Password = strPassword
            ' With no delete style, full parts replace their owner's rows and diff parts merge by
            ' key; no owner window is passed for the password dialog.
            Dim lRecords = RestoreBackup(DataBlock.ExecLayer, Nothing, oRestore, Nothing)
            ' Keeps the current progress value and only updates its text with the number of
            ' restored rows.
            oProgress?.SetProgress(oProgress.Progress, _TF("{0} Datensätze eingespielt", lRecords))
        Finally
            oRestore.Close()
        End Try
    End Sub

End Class
