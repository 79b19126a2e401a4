' Finds and stores content-management files by a CMS key, a language and an optional target row.
' clCms maps one record to typed properties and combines the three target columns into one
' identifier through Target. GetFileForKey reuses one query and calls AddDefaultWhere three times
' to build three subqueries, each less specific than the one before. It unions them and reads the
' first row as a clFile. GetCMSPathForFile turns a file and its target into either a folder path
' or a storage key, and CheckPDFTemplatesForFields fills a clPDFReportTemplateCheckResult by
' comparing PDF form fields with a required list.
Imports System.IO
Imports eAgentur.Net.Tools
Imports mimevel.common.Exceptions

Public Class clCms
    Inherits clRowObjectsBase

    Public Const CMS_KEY_LOOKUPLIST_BASE_NAME As String = "CMS_Keys_"

    'Alle hier hinzugefügten Keys müssen auch in "Declares_Memo.sql" eingetragen werden
    Public Const CMS_KEY_PRODUCT_TERMS_AND_CONDITIONS As String = "TermsAndConditions"

    ''' <summary>
    ''' Each FieldID attribute below starts with this same table id.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "9S"
        End Get
    End Property
    ''' <summary>
    ''' Creates an unbound record whose field properties all start as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Reading the row by its identifier is left to clRowObjectsBase.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oCmsID As clRowIdentifier)
        MyBase.New(DataBlock, oCmsID)
    End Sub
    Public Sub New(ByVal Datablock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(Datablock, oRow)
    End Sub
    ''' <summary>Sprache (Handwerk Code)</summary>
    <FieldID("9S606")> Public Property [Language] As String = Nothing
    ''' <summary>Dateiname</summary>
    <FieldID("9S67Q")> Public Property [FileSequence] As String = Nothing
    ''' <summary>Zugriffsschlüssel</summary>
    <FieldID("9S800")> Public Property [CMSKey] As String = Nothing
    ''' <summary>Inhalt</summary>
    <FieldID("9S801")> Public Property [Content] As String = Nothing
    ''' <summary>Ziel ID</summary>
    <FieldID("9S803")> Public Property [TargetID] As String = Nothing
    ''' <summary>Ziel Objekt Tabelle</summary>
    <FieldID("9S805")> Public Property [TargetTable] As String = Nothing
    ''' <summary>Ziel Besitzer ID</summary>
    <FieldID("9S804")> Public Property [TargetOwner] As String = Nothing
    ''' <summary>
    ''' Composite view of TargetID, TargetOwner and TargetTable, with TargetTable deciding whether a
    ''' target exists at all.
    ''' </summary>
    Public Property Target As clRowIdentifier
        Get
            ' If TargetTable is empty, the getter returns an empty identifier even when TargetID
            ' or TargetOwner still hold values.
            If IsEmpty(TargetTable) Then
                Return New clRowIdentifier()
            End If

            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            ' Assigning Nothing leaves the current target unchanged, so a target cannot be cleared
            ' through this setter.
            If value Is Nothing Then
                Return
            End If

            ' The check runs before any field is written, so an invalid identifier throws without
            ' a partial update.
            If Not IsValidIdentifier(value) Then
                Throw New MimevelException("Kein gültiger Identifier übergeben.")
            End If

            TargetID = value.Key
            TargetTable = value.TableID
            TargetOwner = value.Owner
        End Set
    End Property

    ''' <summary>
    ''' Gibt die Datei für den übergebenen CMS Key zurück
    ''' wenn mehrere Datensätze durch strCmsKey, strLanguage, strDefaultLanguage beim ersten matchen
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="riContext">Kontext</param>
    ''' <param name="strCmsKey">Der zu suchende CMS Key</param>
    ''' <param name="strLanguage">Die zu suchende Sprache</param>
    ''' <param name="strDefaultLanguage">Die Fallback Sprache</param>
    ''' <returns>clFile</returns>
    Public Shared Function GetFileForKey(oDataBlock As clDataBlock, riContext As clRowIdentifier, strCmsKey As String, strLanguage As String, strDefaultLanguage As String) As clFile
        ' An empty key returns Nothing without touching the database.
        If IsEmpty(strCmsKey) Then
            Return Nothing
        End If

        ' Holds one SQL string per search step, and the list order is the priority order of the
        ' union below.
        Dim arrQueries As New List(Of String)

        Dim oQuery As New clSQLQueryNew(xTbl.CS.Table)
        oQuery.From.AddTable(xTbl.CK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        ' Files are joined where the CMS file sequence equals the file sequence and both rows have
        ' the same owner.
        oQuery.From.AddTable(xTbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("9S", xTbl.FI.TableID, xTbl.CS.FileSequence, xTbl.FI.Sequence, xTbl.CS.Owner, xTbl.FI.Owner))
        ' Only file columns are selected, so all three subqueries share one column list and the
        ' row can build a clFile.
        oQuery.Fields.AddRange(xTbl.FI.Table.Fields)
        ' The sort matters most for the third subquery, which does not restrict the language.
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xTbl.CS.Language, True))

        'Zuerst den Case mit Sprache und Context durchsuchen
        AddDefaultWhere(oQuery, strCmsKey, riContext)
        oQuery.Where.AddSimplePart(xTbl.CS.Language, strLanguage)
        ' The same query object is reused for every step, so this limit of one record also applies
        ' to the later GetSQL calls.
        oQuery.MaxRecords = 1
        arrQueries.Add(oQuery.GetSQL())

        'Fallback auf die Default Sprache, weiterhin mit Context
        AddDefaultWhere(oQuery, strCmsKey, riContext)
        ' AddDefaultWhere cleared the first language condition, so this step matches only the
        ' fallback language under the same context.
        oQuery.Where.AddSimplePart(xTbl.CS.Language, strDefaultLanguage)
        arrQueries.Add(oQuery.GetSQL())

        'Ebenfalls den Case ohne die Sprache durchsuchen. Die erste verfügbare Datei nehmen.
        AddDefaultWhere(oQuery, strCmsKey, riContext)
        'Bewusst keine Sprache?
        arrQueries.Add(oQuery.GetSQL())

        ' The third subquery has no language condition and accepts any language. The union keeps
        ' the steps in order, and TOP 1 takes the first row. Example: for language "fr" and
        ' default "en", if only "en" and "de" records exist for the key and context, step one is
        ' empty and step two returns the "en" file. All three steps use the same context, so a
        ' lookup with a context never falls back to records without a target.
        Dim oRow = oDataBlock.GetDataEngine().GetRowDataFromQuery("SELECT TOP 1 * FROM (" & String.Join(vbNewLine & vbNewLine & "UNION ALL" & vbNewLine & vbNewLine, arrQueries.ToArray) & ")tmp")
        If oRow IsNot Nothing Then
            Return New clFile(oDataBlock, oRow)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Clears all earlier conditions first, which lets one query object be reused for each step.
    ''' Callers add the language condition after this call.
    ''' </summary>
    Private Shared Sub AddDefaultWhere(oSQL As clSQLQueryNew, strCmsKey As String, riContext As clRowIdentifier)
        'Where zurücksetzen
        oSQL.Where.Parts.Clear()

        'CMS Key muss gleich sein
        oSQL.Where.AddSimplePart(xTbl.CS.Key, strCmsKey)
        ' Nicht zu löschende Datei
        oSQL.Where.AddSimplePart(xTbl.FI.Obsolete, False)
        'Öffentliche Datei
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("9R801", 2, 4))

        'Kontext
        If riContext IsNot Nothing Then
            ' The context must match the target id, owner and table columns.
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riContext,
                                                                            xTbl.CS.TargetID,
                                                                            xTbl.CS.TargetOwner,
                                                                            xTbl.CS.TargetTable))
        Else
            ' With no context, only records whose three target columns are all empty or null
            ' match.
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xTbl.CS.TargetID))
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xTbl.CS.TargetTable))
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xTbl.CS.TargetOwner))
        End If
    End Sub

    ''' <summary>
    ''' Wraps the file id in an identifier for the file table with no owner and calls the identifier
    ''' overload.
    ''' </summary>
    <Obsolete("Use overload with riFile in place of strFileID instead")>
    Public Shared Function GetCMSPathForFile(strFileName As String, strFileID As String, oTargetObject As clRowIdentifier) As String
        Return GetCMSPathForFile(strFileName, New clRowIdentifier(strFileID, xTbl.FI.Table), oTargetObject)
    End Function

    ''' <summary>
    ''' Gibt den Ablageort für eine Datei im CMS zurück. (Pfad - Datei - Extension)
    ''' </summary>
    ''' <param name="strFileName">Der Dateiname</param>
    ''' <param name="riFile">Die FileID der Datei, damit es keine Dubletten geben kann</param>
    ''' <param name="oTargetObject">Das Ziel Objekt der Datei (z.B. Sparte)</param>
    ''' <returns>Den Path (inkl Dateiname)</returns>
    ''' <remarks>Create Path wird automatisch ausgeführt</remarks>
    Public Shared Function GetCMSPathForFile(strFileName As String, riFile As clRowIdentifier, oTargetObject As clRowIdentifier) As String
        ' Separates the name from its extension; both parts are used below.
        Dim oFile As New clFileName(strFileName)

        Dim strPTable As String = ""
        Dim strPObject As String = ""

        ' Chooses the folder parts. No target, or a target without an entity, gives "global". A
        ' product-owned target whose table is not "21" gives the product entity as the table
        ' folder and the target's entity as the object folder. Any other target uses its own
        ' entity.
        If oTargetObject Is Nothing OrElse IsEmpty(oTargetObject.Table.Entity) Then
            'Global, und nicht als Produkt gespeichert
            strPTable = "global"
        ElseIf oTargetObject.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt AndAlso oTargetObject.TableID <> "21" Then
            strPObject = oTargetObject.Table.Entity
            strPTable = xTbl.PR.Table.Entity
        Else
            strPTable = oTargetObject.Table.Entity
        End If

        Dim strPMandant As String = ""
        Dim strPProdukt As String = ""
        ' The owner folder is added only for mandant- or product-owned tables other than "21" that
        ' have a non-empty owner.
        If oTargetObject IsNot Nothing AndAlso IsNotEmpty(oTargetObject.Owner) AndAlso oTargetObject.Table.OwnerType.IsAnyOf(mdFieldmap.enOwnerType.enOwnerMandant, mdFieldmap.enOwnerType.enOwnerProdukt) AndAlso oTargetObject.Table.TableID <> "21" Then
            strPMandant = BeautifyName(oTargetObject.Owner, False)
        End If

        ' If BeautifyName returns an empty string, the raw key is used as the folder name.
        If oTargetObject IsNot Nothing AndAlso IsNotEmpty(oTargetObject.Key) Then
            strPProdukt = BeautifyName(oTargetObject.Key, False)
            If IsEmpty(strPProdukt) Then strPProdukt = oTargetObject.Key
        End If

        Dim com As String

        ' On a real filesystem the result is a full file path. Any other storage gets a key from
        ' FormatFinalStorageFileName that is built from riFile and the extension, and the original
        ' file name is dropped.
        If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.CMS).IsRealFilesystem Then
            ' Archive is on (mapped) filesystem -> get final Path
            Dim strPath As String = Settings.DBProps.CMSPath.FixedPathValue.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar &
                                    strPTable & Path.DirectorySeparatorChar &
                                    If(IsNotEmpty(strPMandant), strPMandant & Path.DirectorySeparatorChar, "") &
                                    If(IsNotEmpty(strPObject), strPObject & Path.DirectorySeparatorChar, "") &
                                    If(IsNotEmpty(strPProdukt), strPProdukt & Path.DirectorySeparatorChar, "")

            If CheckPath(strPath) Then
                ' Shortens the file name so the whole result is at most 250 characters, counting
                ' the "_" and "." separators. Example: a 100-character path, a 10-character key
                ' and extension "pdf" leave 250 − 115 = 135 characters for the name, giving a
                ' total of 250. If the path, key and extension alone reach about 250 characters,
                ' the length passed to Substring turns negative and it throws.
                com = strPath & riFile.Key & "_" & oFile.FileName.Substring(0, Math.Min(oFile.FileName.Length, 250 - (strPath.Length + riFile.Key.Length + oFile.Extension.Length + 2))) & "." & oFile.Extension
            Else
                'Pfad konnte nicht erstellt werden. Damit keine weiteren Probleme angezeigt werden, hier nichts speichern.
                com = String.Empty
            End If
        Else
            ' Archive is Postgres, Storj etc - no final Path, DB-Based Key needed 
            com = clArchiveStorage.FormatFinalStorageFileName(riFile, "", oFile.Extension)
        End If

        Return com
    End Function


    ''' <summary>
    ''' Überprüft eine Liste an übergebenen Feldern gegen alle vorhandenen PDF Vorlagen mit dem hinterlegten CMS Key
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="oProgress"></param>
    ''' <param name="strContextTableID">Die Tabelle, in welcher die Targetobjects der PDF Vorlagen hinterlegt sind, beispielhaft "21" für Produkt Objekte</param>
    ''' <param name="strCMSKey">der zu überprüfende CMS Key</param>
    ''' <param name="arrPDFFields">die Felder, welche mit Daten im Template gefüllt werden sollen</param>
    ''' <returns>Eine clPDFReportTemplateCheckResult Instanz, welche den Überprüfungsstatus abdeckt</returns>
    Public Shared Function CheckPDFTemplatesForFields(oDataBlock As clDataBlock, oProgress As clProgressCallback, strContextTableID As String, strCMSKey As String, arrPDFFields() As String) As clPDFReportTemplateCheckResult
        ' Every outcome is recorded in this object. Only a user abort returns Nothing instead.
        Dim oReturn As New clPDFReportTemplateCheckResult()

        ' Subquery that yields the file sequences of all CMS records with the given key.
        Dim oCMSSelect As New clSQLQueryNew(xTbl.CS.Table)
        oCMSSelect.From.AddTable(xTbl.CK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oCMSSelect.Fields.Add(xTbl.CS.FileSequence)
        oCMSSelect.Where.AddSimplePart(xTbl.CS.Key, strCMSKey)

        ' The literal "global" selects records without a target table. Any other value matches the
        ' target table exactly, across all target ids and owners.
        If "global".Equals(strContextTableID) Then
            oCMSSelect.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xTbl.CS.TargetTable))
        Else
            oCMSSelect.Where.AddSimplePart(xTbl.CS.TargetTable, strContextTableID)
        End If

        ' Only the value 4 is accepted here, which is narrower than the 2 to 4 range used by
        ' GetFileForKey.
        oCMSSelect.Where.AddSimplePart("9R801", 4)
        oCMSSelect.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xTbl.CS.FileSequence))

        Dim oFileQ As New clSQLQueryNew(xTbl.FI.Table)
        oFileQ.Where.AddSimplePart(xTbl.FI.Obsolete, False)
        ' Non-obsolete files whose sequence appears in the CMS subquery.
        oFileQ.Where.AddSimpleInPart(xTbl.FI.Sequence, oCMSSelect)

        Dim colFiles = oFileQ.GetRows(Of clFile)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clFile(db, rd))
        ' With no files, the result carries only this error and CheckedFiles stays 0.
        If colFiles.Count = 0 Then
            oReturn.Errors.Add(mdGlobals._TF("Es sind für den CMS Key '{0}' keine Dateien gefunden worden.", strCMSKey))
            Return oReturn
        End If

        For Each oFile As clFile In colFiles
            'Abbruch möglich!
            If oProgress.UserTerminated Then
                ' An abort discards the partial result, so callers must handle Nothing.
                Return Nothing
            End If

            ' Increments before formatting the message, so the message shows the number of the
            ' file now being checked. ProgressMax is not set here.
            oProgress.Increment()
            oProgress.Message = mdGlobals._TF("Überprüfe PDF ({0}/{1})", oProgress.Progress, oProgress.ProgressMax)

            ' Each file that is skipped is listed by SequenceID in exactly one category and is not
            ' counted in CheckedFiles.
            Dim strPath As String = FixPath(oFile.File)

            If IsEmpty(strPath) Then
                oReturn.EmptyFilePaths.Add(oFile.SequenceID)
                Continue For
            End If

            If Not File.Exists(strPath) Then
                oReturn.NotExistingFiles.Add(oFile.SequenceID)
                Continue For
            End If

            ' Reads the whole file into memory before checking whether it is empty.
            Dim oPDFContent As New clBLOB(File.ReadAllBytes(strPath))
            oPDFContent.MimeType = "pdf"
            If oPDFContent.Empty Then
                oReturn.EmptyPDFs.Add(oFile.SequenceID)
                Continue For
            End If

            ' The form field names actually present in the PDF.
            Dim arrFoundFields As String() = garveLin.Net.Tools.PdfFormFiller.GetAvailableFields(oPDFContent.Stream)

            ' Required fields missing from the PDF are recorded by their bare name.
            For Each strPDFField As String In arrPDFFields
                If Not arrFoundFields.Contains(strPDFField) Then
                    If Not oReturn.InCorrectPDFTemplates.ContainsKey(oFile.SequenceID) Then oReturn.InCorrectPDFTemplates.Add(oFile.SequenceID, New List(Of String))
                    oReturn.InCorrectPDFTemplates(oFile.SequenceID).Add(strPDFField)
                End If
            Next

            ' PDF fields that are not required are recorded with a translated suffix. Example:
            ' required {A, B} and PDF fields {B, C} give the entries "A" and "C" plus the suffix.
            For Each strPDFField As String In arrFoundFields
                If Not arrPDFFields.Contains(strPDFField) Then
                    If Not oReturn.InCorrectPDFTemplates.ContainsKey(oFile.SequenceID) Then oReturn.InCorrectPDFTemplates.Add(oFile.SequenceID, New List(Of String))
                    oReturn.InCorrectPDFTemplates(oFile.SequenceID).Add(strPDFField & mdGlobals._T("(Feld nicht in Vorlage enthalten)"))
                End If
            Next

            ' A file counts as correct only if neither loop added an entry for it.
            If Not oReturn.InCorrectPDFTemplates.ContainsKey(oFile.SequenceID) Then
                oReturn.CorrectPDFTemplates.Add(oFile.SequenceID)
            End If

            ' Counts files that reached the field comparison, whether they turned out correct or
            ' not.
            oReturn.CheckedFiles += 1
        Next

        'Fehlerhafte Ziele bestimmen
        Dim oCSSel As New clSQLQueryNew(xTbl.CS.Table)
        ' Looks up every CMS record that uses one of the mismatched files, without filtering by
        ' CMS key, context or the value range used above.
        oCSSel.Fields.Add(xTbl.CS.ID)
        oCSSel.Fields.Add(xTbl.CS.FileSequence)
        oCSSel.Fields.Add(xTbl.CS.TargetID)
        oCSSel.Fields.Add(xTbl.CS.TargetTable)
        oCSSel.Fields.Add(xTbl.CS.TargetOwner)
        oCSSel.Fields.Add(xTbl.CS.Language)
        oCSSel.Fields.Add(xTbl.CS.Owner)
        oCSSel.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xTbl.CS.FileSequence, oReturn.InCorrectPDFTemplates.Keys.ToArray()))

        ' Groups the records as file sequence, then target identifier, then the list of languages.
        ' Records without a target table are grouped under an empty identifier. The lookups with
        ' new instances find existing entries only if clRowIdentifier compares by value.
        For Each oCSRow In oCSSel.GetRowDataList(oDataBlock)
            If Not oReturn.InCorrectPDFTemplateTargets.ContainsKey(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString) Then
                oReturn.InCorrectPDFTemplateTargets.Add(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString, New Dictionary(Of clRowIdentifier, List(Of String)))
            End If
            If oCSRow.FieldData(xTbl.CS.TargetTable).Empty Then
                If Not oReturn.InCorrectPDFTemplateTargets(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString).ContainsKey(New clRowIdentifier()) Then
                    oReturn.InCorrectPDFTemplateTargets(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString).Add(New clRowIdentifier(), New List(Of String))
                End If
                oReturn.InCorrectPDFTemplateTargets(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString)(New clRowIdentifier()).Add(oCSRow.FieldData(xTbl.CS.Language).ValueString)
            Else
                If Not oReturn.InCorrectPDFTemplateTargets(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString).ContainsKey(New clRowIdentifier(oCSRow.FieldData(xTbl.CS.TargetID).ValueString, oCSRow.FieldData(xTbl.CS.TargetOwner).ValueString, oCSRow.FieldData(xTbl.CS.TargetTable).ValueString)) Then
                    oReturn.InCorrectPDFTemplateTargets(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString).Add(New clRowIdentifier(oCSRow.FieldData(xTbl.CS.TargetID).ValueString, oCSRow.FieldData(xTbl.CS.TargetOwner).ValueString, oCSRow.FieldData(xTbl.CS.TargetTable).ValueString), New List(Of String))
                End If
                oReturn.InCorrectPDFTemplateTargets(oCSRow.FieldData(xTbl.CS.FileSequence).ValueString)(New clRowIdentifier(oCSRow.FieldData(xTbl.CS.TargetID).ValueString, oCSRow.FieldData(xTbl.CS.TargetOwner).ValueString, oCSRow.FieldData(xTbl.CS.TargetTable).ValueString)).Add(oCSRow.FieldData(xTbl.CS.Language).ValueString)
            End If
        Next

        Return oReturn
    End Function
End Class

''' <summary>
''' Result of CheckPDFTemplatesForFields. The constructor creates every collection, so none of them
''' is Nothing, and entries are keyed by file SequenceID.
''' </summary>
Public Class clPDFReportTemplateCheckResult
    Public Sub New()
        colEmptyFilePaths = New List(Of String)
        colNotExistingFiles = New List(Of String)
        colEmptyPDFs = New List(Of String)
        colCorrectPDFTemplates = New List(Of String)
        colInCorrectPDFTemplates = New Dictionary(Of String, List(Of String))
        colInCorrectTargets = New Dictionary(Of String, Dictionary(Of clRowIdentifier, List(Of String)))
        colErrors = New List(Of String)
    End Sub

    ''' <summary>
    ''' SequenceIDs of files skipped for an empty path, a missing file or empty content.
    ''' </summary>
    Private colEmptyFilePaths As List(Of String)
    Private colNotExistingFiles As List(Of String)
    Private colEmptyPDFs As List(Of String)

    Private colCorrectPDFTemplates As List(Of String)
    ''' <summary>
    ''' For each mismatched file, the missing required fields and the extra fields that carry the
    ''' suffix.
    ''' </summary>
    Private colInCorrectPDFTemplates As Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' For each mismatched file, the targets that use it and the languages under each target.
    ''' </summary>
    Private colInCorrectTargets As Dictionary(Of String, Dictionary(Of clRowIdentifier, List(Of String)))

    Private colErrors As List(Of String)

    ''' <summary>
    ''' These getters return the live collections, which CheckPDFTemplatesForFields fills directly.
    ''' </summary>
    Public ReadOnly Property EmptyFilePaths() As List(Of String)
        Get
            Return colEmptyFilePaths
        End Get
    End Property

    Public ReadOnly Property NotExistingFiles() As List(Of String)
        Get
            Return colNotExistingFiles
        End Get
    End Property

    Public ReadOnly Property EmptyPDFs() As List(Of String)
        Get
            Return colEmptyPDFs
        End Get
    End Property

    Public ReadOnly Property CorrectPDFTemplates() As List(Of String)
        Get
            Return colCorrectPDFTemplates
        End Get
    End Property

    Public ReadOnly Property InCorrectPDFTemplates() As Dictionary(Of String, List(Of String))
        Get
            Return colInCorrectPDFTemplates
        End Get
    End Property

    Public ReadOnly Property InCorrectPDFTemplateTargets() As Dictionary(Of String, Dictionary(Of clRowIdentifier, List(Of String)))
        Get
            Return colInCorrectTargets
        End Get
    End Property

    Public ReadOnly Property Errors() As List(Of String)
        Get
            Return colErrors
        End Get
    End Property

    ''' <summary>
    ''' Number of files whose form fields were compared.
    ''' </summary>
    Public Property CheckedFiles As Integer
End Class
