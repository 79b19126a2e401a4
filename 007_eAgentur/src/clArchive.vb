' Represents one row of an archive table that is bound to a target record, and moves that row
' between the data store and the file system. A clArchiveConfig is chosen from a table ID and
' supplies the archive, target and event-type tables plus every field ID, so the constructors,
' SetRow and Archive all read and write columns through Config. Archive writes the public fields
' back as a new or updated row, then may create an inbox entry and submit the event online. The
' check, open and validate methods look for the referenced file on disk, inside a neighbouring
' _Archive.7z, or by download, and compare its hash with FileHash. Shared helpers build archive
' file names, copy files into the archive path and translate barcode page characters.
Imports System.IO
Imports eAgentur.Fields.Factories
Imports eAgentur.Selections
Imports SevenZip
Imports mimevel.common.Exceptions

''' <summary>
''' Public fields mirror the columns of one archive row. Archived tells Archive whether to add or
''' update, and ID holds the archive row key once one has been assigned.
''' </summary>
Public Class clArchive
    Inherits clManagedClass

    ''' <summary>
    ''' Page characters in order: the character at index n-1 stands for page n, so the string allows
    ''' pages 1 to 9. For example '#' is at index 2 and means page 3. Both barcode page helpers
    ''' depend on this order, so reordering it changes the meaning of existing barcodes.
    ''' </summary>
    Public Const PAGE_ORDER As String = "+=#@%;,^~"

    ''' <summary>
    ''' Set by the base constructor from the table ID. The row-based constructors may replace it
    ''' with a fallback config, which a ReadOnly field allows only inside constructors.
    ''' </summary>
    Public ReadOnly Config As clArchiveConfig
    ''' <summary>
    ''' Key of the archive row. It stays empty until Init, GetFileName, a loaded row or a successful
    ''' Archive fills it.
    ''' </summary>
    Public ID As String
    Public Filename As String
    Public EventType As String
    ''' <summary>
    ''' Defaults to enEvent for new entries; SetRow overwrites it from the stored integer.
    ''' </summary>
    Public EventClass As clEvent.enEventClass = clEvent.enEventClass.enEvent
    Public Subject As String
    Public Description As String
    Public TargetID As String
    Public TargetOwner As String
    ''' <summary>
    ''' Defaults to today's date for new entries; SetRow and the parameter overload of Archive can
    ''' overwrite it.
    ''' </summary>
    Public StartDate As Date = Today
    ''' <summary>
    ''' Declared as Object rather than Date; SetRow stores the field's date value here and Archive
    ''' writes it back unchanged.
    ''' </summary>
    Public EndDate As Object
    ''' <summary>
    ''' Taken from the current user when the object is created; a loaded row replaces it.
    ''' </summary>
    Public CreatedBy As String = mdGlobals.User.UserID
    Public Created As Date
    Public Modified As Date
    ''' <summary>
    ''' Object so it can hold the nullable date that SetRow reads with ValueDateNullable.
    ''' </summary>
    Public ScanDate As Object
    Public ScanID As String
    Public WebPublic As Boolean
    Public Inbound As Boolean
    Public SourceID As String
    Public SourceTable As String
    Public SourceOwner As String
    Public DMSTyp As String
    Public ReportID As String
    Public MassActionRunID As String
    ''' <summary>
    ''' False until the row exists. Archive uses it to choose between adding and updating, and
    ''' between the enPreparedForAdding and enReady row status.
    ''' </summary>
    Public Archived As Boolean = False
    Public SpoolID As String
    Public FileHash As String

    ''' <summary>
    ''' Placeholder file name that ValidateFileLink treats like an empty name, so no file check is
    ''' made for it.
    ''' </summary>
    Friend Shared ReadOnly cstrFilenameEMail As String = "<<E-Mail>>"

    ''' <summary>
    ''' Builds the object from a row identifier. If the identifier does not point into the
    ''' configured archive table, it is taken as the target record itself. Otherwise the archive row
    ''' is read, and its target key comes from KeyFieldID. When that key is empty, other configs are
    ''' tried (see below), and SetRow then copies the columns using whichever config found a key.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier)
        Me.New(oDataBlock, oIdentifier.Table.TableID)
        If Config.ArchiveTable Is Nothing OrElse Config.ArchiveTable.TableID <> oIdentifier.TableID Then
            TargetID = oIdentifier.Key
            TargetOwner = oIdentifier.Owner
        Else
            Dim rd As clRowData = oDataBlock.QueryRow(oIdentifier, False)
            ID = rd.Key
            TargetID = rd.FieldData(Config.KeyFieldID).ValueString
            TargetOwner = rd.Owner

            ' Example: a row in archive table "72" whose key field is empty is read again with
            ' config "B0", whose KeyFieldID is "726B0".
            If String.IsNullOrEmpty(TargetID) AndAlso Config.ArchiveTable.TableID = "72" Then
                Config = New clArchiveConfig("B0")
                TargetID = rd.FieldData(Config.KeyFieldID).ValueString
            ElseIf String.IsNullOrEmpty(TargetID) AndAlso Config.ArchiveTable.TableID = "70" Then
                Config = New clArchiveConfig("80")
                TargetID = rd.FieldData(Config.KeyFieldID).ValueString

                If mdTools.IsEmpty(TargetID) Then
                    Config = New clArchiveConfig("21")
                    TargetID = rd.FieldData(Config.KeyFieldID).ValueString
                End If
            End If

            SetRow(rd)

        End If
    End Sub

    ''' <summary>
    ''' Same mapping as the identifier overload, but from a row already loaded, so no query is made.
    ''' For archive table "70" it falls back to config "80" only.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, rd As clRowData)
        Me.New(oDataBlock, rd.Table.TableID)
        If Config.ArchiveTable Is Nothing OrElse Config.ArchiveTable.TableID <> rd.TableID Then
            TargetID = rd.Key
            TargetOwner = rd.Owner
        Else
            ID = rd.Key
            TargetID = rd.FieldData(Config.KeyFieldID).ValueString
            TargetOwner = rd.Owner
            If String.IsNullOrEmpty(TargetID) AndAlso Config.ArchiveTable.TableID = "72" Then
                Config = New clArchiveConfig("B0")
                TargetID = rd.FieldData(Config.KeyFieldID).ValueString
            ElseIf String.IsNullOrEmpty(TargetID) AndAlso Config.ArchiveTable.TableID = "70" Then
                Config = New clArchiveConfig("80")
                TargetID = rd.FieldData(Config.KeyFieldID).ValueString
            End If
            SetRow(rd)
        End If
    End Sub

    ''' <summary>
    ''' Copies every mapped column of rd into the public fields and marks the object as archived.
    ''' Configs that return early in clArchiveConfig.New leave StartDateFieldID empty. For them
    ''' nothing is copied and Archived stays False, so a later Archive call adds a new row.
    ''' </summary>
    Private Sub SetRow(rd As clRowData)
        If Not String.IsNullOrEmpty(Config.StartDateFieldID) Then
            StartDate = rd.FieldData(Config.StartDateFieldID).ValueDate
            EndDate = rd.FieldData(Config.EndDateFieldID).ValueDate
            EventType = rd.FieldData(Config.EventFieldID).ValueString
            ' The stored integer is cast directly to enEventClass.
            EventClass = CType(rd.FieldData(Config.EventClassFieldID).ValueInteger, clEvent.enEventClass)
            Subject = rd.FieldData(Config.SubjectFieldID).ValueString
            Description = rd.FieldData(Config.DescriptionFieldID).ValueString
            Filename = rd.FieldData(Config.FileFieldID).ValueString
            ScanDate = rd.FieldData(Config.ScanDateFieldID).ValueDateNullable
            ScanID = rd.FieldData(Config.ScanIDFieldID).ValueString
            WebPublic = rd.FieldData(Config.WebPublicFieldID).ValueBoolean
            Inbound = rd.FieldData(Config.InboundFieldID).ValueBoolean
            SourceID = rd.FieldData(Config.SourceIDFieldID).ValueString
            SourceTable = rd.FieldData(Config.SourceTableFieldID).ValueString
            SourceOwner = rd.FieldData(Config.SourceOwnerFieldID).ValueString
            DMSTyp = rd.FieldData(Config.DMSTypFieldID).ValueString
            ReportID = rd.FieldData(Config.ReportIDFieldID).ValueString
            MassActionRunID = rd.FieldData(Config.MassActionRunIDFieldID).ValueString
            CreatedBy = rd.FieldData(Config.CreatedByFieldID).ValueString
            Created = rd.FieldData(Config.CreatedFieldID).ValueDate
            Modified = rd.FieldData(Config.ModifiedFieldID).ValueDate
            SpoolID = rd.FieldData(Config.SpoolIDFieldID).ValueString
            FileHash = rd.FieldData(Config.FileHashFieldID).ValueString
            Archived = True
        End If
    End Sub

    ''' <summary>
    ''' Base constructor used by the others. It selects the config for strTableID and seeds
    ''' WebPublic from that config's default, which stays False for configs that set none.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, strTableID As String)
        MyBase.New(DataBlock)
        Config = GetConfig(strTableID)
        WebPublic = Config.WebPublicDefault
    End Sub

    ''' <summary>
    ''' Source is not stored as a whole: each get rebuilds it from the three Source fields, and an
    ''' empty SourceID means there is no source. Setting Nothing clears all three fields.
    ''' </summary>
    Public Property Source As clRowIdentifier
        Get
            If String.IsNullOrEmpty(SourceID) Then
                Return Nothing
            Else
                Return New clRowIdentifier(SourceID, SourceOwner, SourceTable)
            End If
        End Get
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                SourceID = Nothing
                SourceTable = Nothing
                SourceOwner = Nothing
            Else
                SourceID = value.Key
                SourceTable = value.TableID
                SourceOwner = value.Owner
            End If
        End Set
    End Property

    <Obsolete("Use .Config.TargetTable.TableID instead")>
    Public ReadOnly Property TargetTableID As String
        Get
            Return Config.TargetTable.TableID
        End Get
    End Property

    <Obsolete("Use .Config.ArchiveTable.TableID instead")>
    Public ReadOnly Property ArchiveTableID As String
        Get
            Return Config.ArchiveTable.TableID
        End Get
    End Property

    ''' <summary>
    ''' Archive row identifier. Its owner is TargetOwner, which matches the owner Archive assigns to
    ''' the row when TargetOwner is not empty.
    ''' </summary>
    Public ReadOnly Property Identifier As clRowIdentifier
        Get
            Return New clRowIdentifier(ID, TargetOwner, Config.ArchiveTable)
        End Get
    End Property

    Public ReadOnly Property Target As clRowIdentifier
        Get
            Return New clRowIdentifier(TargetID, TargetOwner, Config.TargetTable)
        End Get
    End Property

    ''' <summary>
    ''' Example: archive table ID "70", ID "123" and owner "X" give "70123+X".
    ''' </summary>
    Public ReadOnly Property DMSBarCodeKey As String
        Get
            Return Config.ArchiveTable.TableID & ID & "+" & TargetOwner
        End Get
    End Property

    ''' <summary>
    ''' Reserves a new archive key from the counter of the archive table's key field and returns it.
    ''' If the config has no archive table, it shows an error and returns Nothing. Setting ID here
    ''' makes Archive reuse this key instead of drawing an automatic one.
    ''' </summary>
    Public Function Init() As String
        If Not CanArchive Then
            mdTools.ShowError(_T("Dokumente in dieser Tabelle können nicht archiviert werden"))
            Return Nothing
        End If
        ID = DataBlock.DataEngine.CounterValue(DataBlock, Config.ArchiveTable.KeyField)
        Init = ID
    End Function

    Public Function GetFileName(strSuffix As String, strType As String) As String
        ' Draws an ID from the archive table counter if none is set yet, so the file name and the
        ' later row key share the same ID.
        If mdTools.IsEmpty(ID) Then ID = Config.ArchiveTable.GetCounterValue(DataBlock)

        Return GetFileName(ID, strSuffix, strType)
    End Function

    ''' <summary>
    ''' Builds a path below the default archive path, in a folder named after the current year and
    ''' month (yyyyMM). Only the "Filesystem" storage setting is accepted; any other value throws
    ''' ArgumentException. Directory plus beautified "ID_suffix" is cut to 200 characters before the
    ''' extension is added. Example: ID "123", suffix "Brief", type ".pdf" gives &lt;archive
    ''' path&gt;&lt;yyyyMM&gt;&lt;separator&gt;123_Brief.pdf when BeautifyName leaves the name
    ''' unchanged. If CheckPath fails, the result is an empty string.
    ''' </summary>
    Public Shared Function GetFileName(ID As String, strSuffix As String, strType As String) As String

        Dim strPath As String
        Dim strYearMonth As String = Today.ToString("yyyyMM")

        If mdGlobals.Settings.DBProps.DefaultArchiveStorage.StringValue <> "Filesystem" Then
            Throw New ArgumentException(_TF("UseCentralEvents=false und Einstellung DefaultArchiveStorage={0} ist nicht erlaubt", mdGlobals.Settings.DBProps.DefaultArchiveStorage.StringValue))
        End If

        strPath = clArchiveStorage.DefaultArchivePath & strYearMonth & Path.DirectorySeparatorChar
        If mdTools.CheckPath(strPath) Then
            ' A leading dot on strType is removed before one dot is added, so ".pdf" and "pdf"
            ' give the same result.
            GetFileName = mdToolsPrivate.Left(strPath & mdTools.BeautifyName(ID & "_" & strSuffix), 200) & "." & If(strType.StartsWith("."c), strType.Remove(0, 1), strType)
        Else
            GetFileName = String.Empty
        End If
    End Function

    ''' <summary>
    ''' Passes no publish date, so any inbox item created gets none.
    ''' </summary>
    <Obsolete("clArchiveManager.Archive benutzen wrapped dies für die neue Ereignisstruktur")>
    Public Function Archive(strFN As String, strEvent As String, strSubject As String, strDescription As String, strTarget As String, strOwner As String, Optional dDate As Date = Nothing, Optional clAdditional As Microsoft.VisualBasic.Collection = Nothing) As clRowIdentifier
        Return Archive(strFN, strEvent, strSubject, strDescription, strTarget, strOwner, dDate, Nothing, clAdditional)
    End Function

    ''' <summary>
    ''' Copies the arguments into the public fields, then runs the main overload. dDate replaces
    ''' StartDate only when it differs from the default Date value, so omitting it keeps the current
    ''' StartDate.
    ''' </summary>
    <Obsolete("clArchiveManager.Archive benutzen wrapped dies für die neue Ereignisstruktur")>
    Public Function Archive(strFN As String, strEvent As String, strSubject As String, strDescription As String, strTarget As String, strOwner As String, Optional dDate As Date = Nothing, Optional dPublishDate As Date? = Nothing, Optional clAdditional As Microsoft.VisualBasic.Collection = Nothing) As clRowIdentifier
        Filename = strFN
        EventType = strEvent
        Subject = strSubject
        Description = strDescription
        TargetID = strTarget
        TargetOwner = strOwner
        If dDate <> Nothing Then StartDate = dDate

        Return Archive(dPublishDate, clAdditional)
    End Function

    <Obsolete("clArchiveManager.Archive benutzen wrapped dies für die neue Ereignisstruktur")>
    Public Function Archive(Optional clAdditional As Microsoft.VisualBasic.Collection = Nothing) As clRowIdentifier
        Return Archive(Nothing, clAdditional)
    End Function

    ''' <summary>
    ''' Writes the object as one row of the archive table and returns the row's identifier. Every
    ''' mapped field is set from the public fields, then the row is added on the first call or
    ''' updated once Archived is True. After saving, a recipient for online publication is worked
    ''' out from the table IDs. For web-public entries that have a file, an inbox item is created
    ''' once and, depending on settings, the event is also submitted to the online inbox.
    ''' </summary>
    <Obsolete("clArchiveManager.Archive benutzen wrapped dies für die neue Ereignisstruktur")>
    Public Function Archive(dPublishDate As Date?, Optional clAdditional As Microsoft.VisualBasic.Collection = Nothing) As clRowIdentifier
        Dim rd As New clRowData(Config.ArchiveTable)

        rd.SetFieldData(New clRowData.clFieldData(Config.KeyFieldID, TargetID))
        rd.SetFieldData(New clRowData.clFieldData(Config.StartDateFieldID, StartDate))
        rd.SetFieldData(New clRowData.clFieldData(Config.EndDateFieldID, EndDate))
        rd.SetFieldData(New clRowData.clFieldData(Config.EventFieldID, EventType))
        rd.SetFieldData(New clRowData.clFieldData(Config.EventClassFieldID, EventClass))
        rd.SetFieldData(New clRowData.clFieldData(Config.SubjectFieldID, Subject))
        rd.SetFieldData(New clRowData.clFieldData(Config.DescriptionFieldID, Description))
        ' The file name is stored in the form MakeArchivePath returns, not as given.
        rd.SetFieldData(New clRowData.clFieldData(Config.FileFieldID, mdTools.MakeArchivePath(Filename)))
        rd.SetFieldData(New clRowData.clFieldData(Config.ScanDateFieldID, ScanDate))
        rd.SetFieldData(New clRowData.clFieldData(Config.ScanIDFieldID, ScanID))
        rd.SetFieldData(New clRowData.clFieldData(Config.WebPublicFieldID, WebPublic))
        rd.SetFieldData(New clRowData.clFieldData(Config.InboundFieldID, Inbound))
        rd.SetFieldData(New clRowData.clFieldData(Config.SourceIDFieldID, SourceID))
        rd.SetFieldData(New clRowData.clFieldData(Config.SourceTableFieldID, SourceTable))
        rd.SetFieldData(New clRowData.clFieldData(Config.SourceOwnerFieldID, SourceOwner))
        rd.SetFieldData(New clRowData.clFieldData(Config.DMSTypFieldID, DMSTyp))
        rd.SetFieldData(New clRowData.clFieldData(Config.ReportIDFieldID, ReportID))
        rd.SetFieldData(New clRowData.clFieldData(Config.MassActionRunIDFieldID, MassActionRunID))
        rd.SetFieldData(New clRowData.clFieldData(Config.CreatedByFieldID, CreatedBy))
        ' An unset Created (the default Date) is replaced by the current time, so the row never
        ' receives the default date.
        rd.SetFieldData(New clRowData.clFieldData(Config.CreatedFieldID, If(Created = Nothing, Date.Now, Created)))
        rd.SetFieldData(New clRowData.clFieldData(Config.SpoolIDFieldID, SpoolID))
        rd.SetFieldData(New clRowData.clFieldData(Config.FileHashFieldID, FileHash))

        ' For target table "80", field "70710" receives the default owner of xtbl.KU.Table.
        If Config.TargetTable.TableID = "80" Then
            rd.SetFieldData(New clRowData.clFieldData("70710", xtbl.KU.Table.DefaultOwner))
        End If

        rd.Owner = TargetOwner
        ' An empty owner is replaced by the table's default owner only for tables of owner type
        ' enOwnerVertrieb; other tables keep the empty owner.
        If mdTools.IsEmpty(rd.Owner) AndAlso rd.Table.OwnerType = enOwnerType.enOwnerVertrieb Then
            rd.Owner = rd.Table.DefaultOwner
        End If

        ' Extra fields are applied after the standard ones, so they can override them. Each item
        ' in this 1-based Collection must be an IList whose element 0 is the field ID and element
        ' 1 the value; both are converted to text. An item that is not a list makes DirectCast
        ' throw InvalidCastException.
        If clAdditional IsNot Nothing Then
            For i As Integer = 1 To clAdditional.Count
                Dim clColl As IList = DirectCast(clAdditional.Item(i), IList)
                rd.SetFieldData(New clRowData.clFieldData(mdTypes.MakeText(clColl(0)), mdTypes.MakeText(clColl(1))))
            Next
        End If

        ' A key reserved earlier by Init or GetFileName is reused; otherwise the archive table's
        ' counter supplies one.
        If String.IsNullOrEmpty(ID) Then
            rd.SetAutoCounterKey(Config.ArchiveTable, DataBlock)
        Else
            rd.Key = ID
        End If

        If Not Archived Then
            rd.Status = clRowData.enRowStatus.enPreparedForAdding
        Else
            rd.Status = clRowData.enRowStatus.enReady
        End If

        ' Runs on the finished row before the add or update, so anything it sets on rd is saved
        ' with the row.
        clArchiveManager.UpdateFileHash(rd)

        ' After the first add, ID and Archived are set, so a second Archive call on the same
        ' object updates this row instead of adding another.
        If Not Archived Then
            clDataEngine.AddNewData(DataBlock, rd)
            ID = rd.Key
            Archived = True
        Else
            clDataEngine.UpdateData(DataBlock, rd)
        End If

        ' Recipient for online publication. For archive tables "70" and "72": target table "80"
        ' takes the key from field "70610". Otherwise archive table "70" looks up field "20610" of
        ' the first row whose "20000" equals TargetID and "20999" equals TargetOwner. Target "B0"
        ' looks up "10000" where "106B0" and "10999" match, and any other case uses TargetID
        ' directly. Archive table "71" uses TargetID in xtbl.BE.Table. Other archive tables get no
        ' recipient, which skips both inbox steps.
        Dim onlineTargetIdentifier As clRowIdentifier = Nothing
        If Config.ArchiveTable.TableID.IsAnyOf({"70", "72"}) Then
            If Config.TargetTable.TableID = "80" Then
                Dim targetKey As String = rd.FieldData("70610").ValueString
                If mdTools.IsNotEmpty(targetKey) Then
                    onlineTargetIdentifier = New clRowIdentifier(targetKey, xtbl.KU.Table)
                End If
            ElseIf Config.ArchiveTable.TableID = "70" Then
                Dim targetKey As String = mdTypes.MakeText(DataBlock.GetDomFirst("20610", New String()() {New String() {"20000", TargetID}, New String() {"20999", TargetOwner}}))
                If mdTools.IsNotEmpty(targetKey) Then
                    onlineTargetIdentifier = New clRowIdentifier(targetKey, xtbl.KU.Table)
                End If
            ElseIf Config.TargetTable.TableID = "B0" Then
                Dim targetKey As String = mdTypes.MakeText(DataBlock.GetDomFirst("10000", New String()() {New String() {"106B0", TargetID}, New String() {"10999", TargetOwner}}))
                If mdTools.IsNotEmpty(targetKey) Then
                    onlineTargetIdentifier = New clRowIdentifier(targetKey, xtbl.KU.Table)
                End If
            Else
                onlineTargetIdentifier = New clRowIdentifier(TargetID, xtbl.KU.Table)
            End If
        ElseIf Config.ArchiveTable.TableID.IsAnyOf({"71"}) Then
            onlineTargetIdentifier = New clRowIdentifier(TargetID, xtbl.BE.Table)
        End If

        ' OK: Wenn das Archiv belegt wird: Wenn OnlineFlag gewünscht, wenn FileName vorhanden: Hier in die Inbox übergeben
        If WebPublic AndAlso Not String.IsNullOrEmpty(Filename) AndAlso onlineTargetIdentifier IsNot Nothing Then

            ' Counts inbox rows already linked to this archive row (fields 7J800 to 7J802) and to
            ' this recipient's key and table. A new item is saved only when none exists, so
            ' repeated Archive calls on an updated row create no duplicates.
            Dim query = New clSQLQueryNew(xtbl.EM.Table, enSqlFlags.None)
            query.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7J000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "7J800", "7J801", "7J802"))
            query.Where.AddSimplePart("7J803", onlineTargetIdentifier.Key)
            query.Where.AddSimplePart("7J805", onlineTargetIdentifier.TableID)


            Dim existsEntry = DataBlock.DataEngine.GetBoolFromQuery((query))


            If Not existsEntry Then
                ' dPublishDate is passed straight through as the item's Published value, so
                ' Nothing leaves it unset.
                Dim inbox = New clInboxItem(DataBlock) With {
                    .Target = Identifier, .Recipient = onlineTargetIdentifier, .Subject = Subject, .Published = dPublishDate
                }
                inbox.Save()

            End If
        End If

        ' Online submission needs EServiceUploadPrinter plus the setting that matches the archive
        ' table: SendEventsToCustomerPortalInbox for "70" and "72", or
        ' SendEventsToCarerPortalInbox for "71".
        If mdGlobals.Settings.DBProps.EServiceUploadPrinter.Value Then


            If (mdGlobals.Settings.DBProps.SendEventsToCustomerPortalInbox.Value AndAlso Config.ArchiveTable.TableID.IsAnyOf({"70", "72"})) _
                OrElse
                (mdGlobals.Settings.DBProps.SendEventsToCarerPortalInbox.Value AndAlso Config.ArchiveTable.TableID.IsAnyOf({"71"})) Then

                ' Failures are shown to the user but not rethrown, so the saved row's identifier
                ' is still returned.
                Try
                    If WebPublic AndAlso onlineTargetIdentifier IsNot Nothing AndAlso mdTools.IsNotEmpty(Filename) Then
                        Dim fiveMinutesFromNow = DateTime.Now.AddHours(1)
                        ' Only the name part of Filename, without its directory, is sent as the
                        ' document name.
                        Dim documentname = System.IO.Path.GetFileName(Filename)
                        mdEService.SubmitEventToInbox(rd.Identifier, documentname, onlineTargetIdentifier, Description, fiveMinutesFromNow, "", "", "")
                    End If
                Catch ex As Exception
                    mdTools.ShowError(ex, _T("Senden an Inbox fehlgeschlagen"), True)
                End Try
            End If
        End If
        Return rd.Identifier
    End Function

    Public Function GetTargetCaption() As String
        Return DataBlock.GetRecordCaption(Target)
    End Function

    ''' <summary>
    ''' False only when the table ID matched no case in clArchiveConfig, because every listed case
    ''' sets ArchiveTable.
    ''' </summary>
    Public ReadOnly Property CanArchive As Boolean
        Get
            Return Config.ArchiveTable IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Creates a new config on each call; nothing is cached between calls.
    ''' </summary>
    Public Shared Function GetConfig(strTableID As String) As clArchiveConfig
        Dim res As clArchiveConfig = New clArchiveConfig(strTableID)
        Return res
    End Function

    ''' <summary>
    ''' Reports whether the document file can be found. The name comes from Filename or, when that
    ''' is empty, from a freshly read row, and is resolved with FixPath. A missing directory gives
    ''' False unless the stored name starts with %Archivepath%. With bVerifyHash, the local file's
    ''' hash must match FileHash, compared case-insensitively.
    ''' </summary>
    Public Function CheckArchiveDocument(Optional bVerifyHash As Boolean = False) As Boolean
        Dim Filename = If(mdTools.IsNotEmpty(Me.Filename), Me.Filename, DataBlock.GetRow(Identifier, True).FieldData(Config.FileFieldID).ValueString)
        Dim Dateiname = mdTools.FixPath(Filename)

        If mdTools.IsEmpty(Dateiname) Then Return False

        Dim Verzeichnis As String = Path.GetDirectoryName(Dateiname)

        If (Not Filename.StartsWithCI("%Archivepath%")) AndAlso Not Directory.Exists(Verzeichnis) Then Return False

        ' A file missing on disk but listed in _Archive.7z in the same directory counts as
        ' present, even when bVerifyHash is True, because nothing is extracted to hash.
        If Not File.Exists(Dateiname) Then
            Dim ArchiveFile As String = Path.GetDirectoryName(Dateiname) & "\_Archive.7z"
            If File.Exists(ArchiveFile) Then
                Try
                    Using archiv As SevenZip.Archive = SevenZip.Archive.Open(ArchiveFile, True)
                        Dim FileNameWithoutPath = Path.GetFileName(Dateiname)
                        If archiv.ContainsFile(FileNameWithoutPath) Then
                            Return True
                        End If
                    End Using
                Catch ex As Exception
                    ' Errors opening or reading the 7z file are only logged. The method then falls
                    ' through to the plain existence test, which returns False for the missing
                    ' file.
                    mdLogger.LogException("SevenZip Archive Extraction. Archive=" & ArchiveFile & " filename=" & Dateiname, ex)
                End Try
            End If
        End If

        If Not bVerifyHash OrElse Not File.Exists(Dateiname) Then
            Return File.Exists(Dateiname)
        End If

        Dim localHash As String = mdGlobals.GetFileHash(Dateiname)
        If Not localHash.EqualsCI(FileHash) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Opens the document of the archive row in the viewer, reading the row again to get current
    ''' data. The chosen path is offered to handlers of enOpenArchiveDocument, which may cancel or
    ''' replace it. URLs are checked with a HEAD request. Local paths are searched on disk, then in
    ''' _Archive.7z, then downloaded for replicated %Archivepath% entries. Before the file is shown,
    ''' a hash mismatch with FileHash triggers a fresh download.
    ''' </summary>
    Public Sub OpenArchiveDocument()
        Dim rdEvent As clRowData = DataBlock.GetRow(Identifier, True) ' Neueste daten holen

        Dim filename As String
        ' Archive tables listed in DocumentTables are handled as receipts. The file comes from the
        ' receipt, or, when it has none, its BLOB is written to a new temporary file typed by the
        ' receipt's data type.
        If Array.IndexOf(mdGlobals.TableMap.DocumentTables, Config.ArchiveTable.TableID) >= 0 Then

            Dim beleg = New clReceipt(DataBlock, rdEvent)

            If beleg.Row.Status <> clRowData.enRowStatus.enReady Then
                Throw New mimevel.common.Exceptions.MimevelException("Der Beleg-Datensatz mit der id " & rdEvent.FullID & " existiert nicht")
            End If

            filename = beleg.Datei

            If String.IsNullOrEmpty(filename) Then
                filename = mdTemporaryFiles.GetTemporaryFileName(beleg.DocumentDataType).BuildUp()
                System.IO.File.WriteAllBytes(filename, beleg.BLOB.BinaryData)
            End If

        Else
            If rdEvent.Status <> clRowData.enRowStatus.enReady Then
                Throw New MimevelException(_TF("Der Ereignis-Datensatz mit der id {0} existiert nicht", rdEvent.FullID))
            End If

            filename = If(mdTools.IsNotEmpty(Me.Filename), Me.Filename, DataBlock.GetRow(Identifier, True).FieldData(Config.FileFieldID).ValueString)
        End If


        ' Handlers receive this object and the args. Setting Cancel stops here; otherwise
        ' ArchivePath becomes the path used from now on, and an empty path also stops.
        Dim openEventArgs = New mdBaseScripts.clOpenArchiveDocumentEventArgs(filename)
        mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enOpenArchiveDocument, New Object() {Me, openEventArgs})
        If openEventArgs.Cancel Then
            Return
        End If
        filename = openEventArgs.ArchivePath
        If String.IsNullOrEmpty(filename) Then
            Return
        End If

        Dim strDateiname As String = mdTools.FixPath(filename)
        ' A HEAD request checks the URL without fetching the body. Only status OK shows the file;
        ' any other status returns silently, and an exception falls through to the local-file
        ' checks at checkNext.
        If filename.StartsWithCI("http://") OrElse filename.StartsWithCI("https://") Then
            Try
                Dim httpWebRequest As System.Net.HttpWebRequest = mdEService.CreateHttpWebRequest(filename)
                httpWebRequest.Method = "HEAD"
                Dim httpResponse = CType(httpWebRequest.GetResponse, System.Net.HttpWebResponse)
                If httpResponse.StatusCode = System.Net.HttpStatusCode.OK Then
                    mdTools.ShowFile(filename)
                End If
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
                GoTo checkNext
            End Try
            Return
        End If
checkNext:
        ' The directory is taken before any switch to a temporary file below, so the later
        ' CheckPath and error messages refer to the original folder.
        Dim strVerzeichnis = Path.GetDirectoryName(strDateiname)

        If Not filename.StartsWithCI("%Archivepath%") AndAlso Not Directory.Exists(strVerzeichnis) Then
            mdTools.ShowError(_TF("Das Verzeichnis ""{0}"" ist von Ihrem System derzeit nicht erreichbar!", strVerzeichnis))
            Return
        End If

        If Not File.Exists(strDateiname) Then
            ' The file is extracted from _Archive.7z back to its original path. If that write
            ' fails, a temporary file with the same extension receives the bytes and becomes
            ' strDateiname.
            Dim ArchiveFile = Path.GetDirectoryName(strDateiname) & "\_Archive.7z"
            If File.Exists(ArchiveFile) Then
                Try
                    Using archiv As SevenZip.Archive = SevenZip.Archive.Open(ArchiveFile, True)
                        Dim FileNameWithoutPath = Path.GetFileName(strDateiname)
                        If archiv.ContainsFile(FileNameWithoutPath) Then
                            Dim contents As Byte() = archiv.Files(FileNameWithoutPath).Read()
                            Try
                                File.WriteAllBytes(strDateiname, contents)
                            Catch ex As Exception
                                mdTracer.TraceWarn($"Could not create archive file original destination {strDateiname}. Trying temporary path")
                                Dim temp = mdTemporaryFiles.GetTemporaryFileName(Path.GetExtension(strDateiname)).BuildUp()
                                Try
                                    File.WriteAllBytes(temp, contents)
                                    strDateiname = temp
                                Catch ex2 As Exception
                                    mdTools.ShowError(ex2, _TF("Die Datei ""{0}"" konnte nicht erstellt werden!", strDateiname), True)
                                End Try
                            End Try

                        End If
                    End Using
                Catch ex As Exception
                    mdLogger.LogException("SevenZip Archive Extraction. Archive=" & ArchiveFile & " filename=" & strDateiname, ex)
                    mdTools.ShowError(_TF("Die Datei ""{0}"" konnte aufgrund eines Fehler nicht aus dem Archiv {1} entpackt werden!", filename, ArchiveFile))
                End Try
            End If

            If Not File.Exists(strDateiname) Then
                ' Downloads only for names starting with %Archivepath% whose row has a
                ' ReplicationDate later than the default date. The folder is created first through
                ' CheckPath.
                If filename.StartsWithCI("%Archivepath%") AndAlso rdEvent.ReplicationDate > Nothing Then
                    If mdTools.CheckPath(strVerzeichnis) Then
                        If Not mdEService.DownloadWebDocument(DataBlock, rdEvent.Key, rdEvent.Owner, rdEvent.TableID, strDateiname) Then
                            mdTools.ShowError(_TF("Die Datei ""{0}"" konnte nicht heruntergeladen werden!", filename))
                        End If
                    Else
                        mdTools.ShowError(_TF("Der Pfad ""{0}"" konnte nicht erstellt werden!", strVerzeichnis))
                    End If
                Else
                    mdTools.ShowError(_TF("Die Datei ""{0}"" existiert nicht", filename))
                End If
            End If

        End If

        If File.Exists(strDateiname) Then
            Dim localHash As String = mdGlobals.GetFileHash(strDateiname)
            ' A stored hash that differs from the local file's hash is treated as a stale copy,
            ' unless the stored value contains "Old Hash:". The local file is kept under a new
            ' name with its hash appended, for example report.pdf with hash ABC becomes
            ' report_ABC.pdf. The document is then downloaded again to the original path before it
            ' is shown.
            If mdTools.IsNotEmpty(FileHash) AndAlso Not localHash.EqualsCI(FileHash) AndAlso Not FileHash.Contains("Old Hash:") Then
                mdTracer.TraceInfo($"File hashes of local file vs file hash from record do not match => downloading again. Hash(file)={localHash} EX_FileHash={FileHash}")
                Dim renameFrom = Path.Combine(Path.GetDirectoryName(strDateiname), Path.GetFileNameWithoutExtension(strDateiname) & "_" & localHash & Path.GetExtension(strDateiname))
                mdAutoUpdate.TryRename(strDateiname, renameFrom)
                Using pcb = New clProgressCallback(1)
                    mdEService.DownloadWebDocument(DataBlock, Identifier.Key, Identifier.Owner, Identifier.TableID, strDateiname, pcb)
                End Using
            End If
            mdTools.ShowFile(strDateiname)
        Else
            mdTools.ShowError(_TF("Die Datei ""{0}"" konnte nicht gefunden werden!", strDateiname))
        End If

    End Sub

    ''' <summary>
    ''' Checks the form's file link, sets oResult and enables or disables btnShowFile. An empty name
    ''' or the e-mail placeholder is OK with the button disabled. A missing file is Info when
    ''' DownloadWebDocument reports success; the button is then enabled only if the row exists and
    ''' the form has no unsaved changes. Otherwise the result is Warn with the button disabled.
    ''' Returns True for OK and Info.
    ''' </summary>
    Public Function ValidateFileLink(bFormDirty As Boolean, btnShowFile As Control, Optional oResult As clControlValidatorResult = Nothing) As Boolean

        Dim filename = mdTypes.MakeText(Me.Filename)
        Dim Dateiname As String = mdTools.FixPath(filename)

        If oResult Is Nothing Then
            oResult = New clControlValidatorResult
        End If

        If mdTools.IsEmpty(Me.Filename) OrElse Me.Filename = cstrFilenameEMail Then
            oResult.Result = clControlValidatorResult.enValidationResult.enOK
            oResult.Message = ""
            btnShowFile.Enabled = False
        Else
            ' The first call tests presence only and the second adds the hash comparison, so Info
            ' here means the file is present but its hash differs.
            If CheckArchiveDocument(False) Then
                If CheckArchiveDocument(True) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                    oResult.Message = ""
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enInfo
                    oResult.Message = _T("Die Dateihashes vom Server und von der lokalen Datei stimmen nicht überein")
                End If
                btnShowFile.Enabled = True
            Else
                If mdEService.DownloadWebDocument(DataBlock, Identifier) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enInfo
                    oResult.Message = _TF("Die Datei '{0}' ist lokal nicht vorhanden, kann jedoch zum Anzeigen von der Web-Plattform heruntergeladen werden.", mdTools.FixPath(Me.Filename))
                    btnShowFile.Enabled = (DataBlock.DataEngine.CheckIDExists(Identifier) AndAlso Not bFormDirty)
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                    oResult.Message = _TF("Die Datei '{0}' existiert nicht!", mdTools.FixPath(Me.Filename))
                    btnShowFile.Enabled = False
                End If
            End If
        End If

        ValidateFileLink = mdTools.IsOneOf(oResult.Result, clControlValidatorResult.enValidationResult.enOK, clControlValidatorResult.enValidationResult.enInfo)
    End Function

    ''' <summary>
    ''' Returns the Page number for a Barcode (1-based).
    ''' Throws an exeception if no page number could be determined.
    ''' Does not use FirstPageNumber from the Archive Properties!
    ''' </summary>
    ''' <param name="strBarcode"></param>
    ''' <returns>page number (1-based) for character at index 11 in the page order "+=#@%;,^~" (it is not 0-based!!)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPageNumberFromBarcode(ByVal strBarcode As String) As Integer
        ' Only barcodes of 13 to 15 characters are read, and the page character sits at index 11.
        ' Example: index 11 holding ';' gives IndexOf 5, so page 6. An unknown character throws
        ' clPageOrderNotFoundException, while a wrong length only shows an error and returns -1,
        ' which callers must check for.
        If strBarcode.Length > 12 AndAlso strBarcode.Length < 16 Then
            Dim idx = PAGE_ORDER.IndexOf(strBarcode.ToCharArray()(11))
            If idx > -1 Then
                Return idx + 1
            Else
                Throw New clPageOrderNotFoundException(_TF("Für das Seitenzahlzeichen: {0} im Barcode ist keine Seitenzahl definiert.", strBarcode.ToCharArray()(11)))
            End If
        Else
            mdTools.ShowError(_T("Ungültige Barcodelänge"))
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Inverse of GetPageNumberFromBarcode: page 1 gives '+' and page 9 gives '~'. Pages below 1 or
    ''' beyond the 9 characters of PAGE_ORDER throw clPageOrderNotFoundException.
    ''' </summary>
    Public Shared Function GetPageCharForBarcode(nPageNumber As Integer) As Char
        If nPageNumber < 1 Then
            Throw New clPageOrderNotFoundException(_T("Seitennummern <= 0 nicht erlaubt."))
        End If
        If nPageNumber > PAGE_ORDER.Length Then
            Throw New clPageOrderNotFoundException(_T("Seitennummer grösser als maximal erlaubte Seitenanzahl."))
        End If
        Return PAGE_ORDER.ToCharArray()(nPageNumber - 1)
    End Function

    ''' <summary>
    ''' Copies an existing file into the archive folder that clVBA computes for the prefix. It uses
    ''' table "7Q" when UseCentralEvents is on and "70" otherwise. Returns Nothing when the source
    ''' does not exist; otherwise the copy helper's result, which is Nothing on refusal or failure,
    ''' is passed through MakeArchivePath.
    ''' </summary>
    Public Shared Function CopyFileToArchive(Datablock As clDataBlock, strFileName As Object, strPrefix As String, bReplaceAndBackupPrevious As Boolean) As String
        Dim oSource = New clFileName
        oSource.SplitUp(mdTypes.MakeText(strFileName))

        Dim oDest = New clFileName()
        If oSource.Exists Then
            oDest.SplitUp(mdTools.FixPath(clVBA.GetResultingArchivePathForID(Datablock, strFileName, If(mdGlobals.Settings.DBProps.UseCentralEvents.Value, "7Q", "70"), strPrefix)))
            Return mdTools.MakeArchivePath(CopyFileToPath_Int(Datablock,
                                      oSource,
                                      oDest,
                                      bReplaceAndBackupPrevious))
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same as the prefix overload, except that the destination folder comes from the given row
    ''' identifier.
    ''' </summary>
    Public Shared Function CopyFileToArchive(Datablock As clDataBlock, strFileName As Object, oIdentifier As clRowIdentifier, bReplaceAndBackupPrevious As Boolean) As String
        Dim oSource = New clFileName
        oSource.SplitUp(mdTypes.MakeText(strFileName))

        Dim oDest = New clFileName
        If oSource.Exists Then
            oDest.SplitUp(mdTools.FixPath(clVBA.GetResultingArchivePathForIdentifier(Datablock, strFileName, oIdentifier)))
            Return mdTools.MakeArchivePath(CopyFileToPath_Int(Datablock,
                                                              oSource,
                                                              oDest,
                                                              bReplaceAndBackupPrevious))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Copies oFN to oDest and returns the destination path. It returns Nothing when the user
    ''' cancels, when the destination exists and replacing is not allowed, or when the copy does not
    ''' produce the file.
    ''' </summary>
    Public Shared Function CopyFileToPath_Int(Datablock As clDataBlock, oFN As clFileName, oDest As clFileName, bReplaceAndBackupPrevious As Boolean) As String

        Try
            Dim fileSize = clArchiveStorage.GetFileSize(oFN.BuildUp)
            ' The setting is in megabytes and fileSize is in bytes; a setting of 10, for example,
            ' gives a limit of 10485760 bytes. Above the limit the user chooses between copying
            ' anyway (1000) and cancelling (2000), and only 2000 aborts.
            If mdGlobals.Settings.DBProps.UploadMaxRequestSizeWithDocuments.Value * 1024 * 1024 < fileSize Then
                If mdTools.ShowInfo(Nothing, _T("Datei zu groß"), _TF("Die Dateigröße {0:0.00} MB ist größer als die Maximal erlaubte Größe {1} MB für den Dateiupload. Die Datei ist zu groß. Die Prüfung bezieht sich auf den Wert in der Einstellung ""UploadMaxRequestSizeWithDocuments""." & vbCrLf & "Dies könnte zu Syncproblemen führen.", fileSize / (1024 * 1024), mdGlobals.Settings.DBProps.UploadMaxRequestSizeWithDocuments.Value), _T("Datei zu groß"), Nothing, New String() {CStr(_Option("Datei trotzdem kopieren", 1000)), CStr(_Option("Abbrechen", 2000))}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 2000 Then
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            ' Errors while reading the size or showing the dialog are only logged and the copy
            ' continues, so a failed size check does not block the copy.
            mdLogger.LogException("clArchive:CopyFileToPath_Int", ex)
        End Try
        If oDest.Exists Then
            ' Replacing keeps a single backup. An older name.bak is removed or renamed first, then
            ' the current destination is renamed to name.bak, so the copy below lands on a free
            ' path.
            If bReplaceAndBackupPrevious Then
                Dim backupFilename = oDest.BuildUp & ".bak"
                mdLogger.LogInfo("clArchive.CopyFileToPath",
                                 "Target " & oDest.BuildUp & "exists, bReplaceAndBackupPrevious=true => removing previous backups and creating " & backupFilename)
                If mdTools.FileExist(backupFilename) Then
                    mdAutoUpdate.TryKillOrRename(backupFilename)
                End If
                mdAutoUpdate.TryRename(oDest.BuildUp, backupFilename)
            Else
                mdLogger.LogInfo("clArchive.CopyFileToPath",
                                 "Target " & oDest.BuildUp & " exists, but bReplaceAndBackupPrevious=false, returning Nothing")
                Return Nothing
            End If
        End If

        ' The destination must exist after TryCopy; a reported success without the file still
        ' yields Nothing.
        If mdAutoUpdate.TryCopy(oFN, oDest) AndAlso oDest.Exists Then
            Return oDest.BuildUp
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Maps a table ID to the archive, target and event-type tables and derives the archive field
    ''' IDs from the archive table's ID. Several IDs share one mapping, for example "20", "70" and
    ''' "76". Configs "28", "27" and "55" set only the tables and key field, then return early,
    ''' leaving the other field IDs and EventTypeConfig Nothing. Unknown IDs leave even ArchiveTable
    ''' Nothing, which IsValid and CanArchive report.
    ''' </summary>
    Public Class clArchiveConfig
        Public ReadOnly WebPublicDefault As Boolean
        Public ReadOnly TargetTable As mdFieldmap.TableMap.Entry
        Public ReadOnly ArchiveTable As mdFieldmap.TableMap.Entry
        Public ReadOnly EventTypeTable As mdFieldmap.TableMap.Entry
        Public ReadOnly KeyFieldID As String
        Public ReadOnly StartDateFieldID As String
        Public ReadOnly EndDateFieldID As String
        Public ReadOnly EventFieldID As String
        Public ReadOnly ReportIDFieldID As String
        Public ReadOnly SubjectFieldID As String
        Public ReadOnly DescriptionFieldID As String
        Public ReadOnly FileFieldID As String
        Public ReadOnly PropertyFieldID As String
        Public ReadOnly ScanDateFieldID As String
        Public ReadOnly ScanIDFieldID As String
        Public ReadOnly WebPublicFieldID As String
        Public ReadOnly InboundFieldID As String
        Public ReadOnly SourceTableFieldID As String
        Public ReadOnly SourceIDFieldID As String
        Public ReadOnly SourceOwnerFieldID As String
        Public ReadOnly DMSTypFieldID As String
        Public ReadOnly EventClassFieldID As String
        Public ReadOnly StatusFieldID As String
        Public ReadOnly AssignedFieldID As String
        Public ReadOnly RequestToFieldID As String
        Public ReadOnly SeverityFieldID As String
        Public ReadOnly MassActionRunIDFieldID As String
        Public ReadOnly ComplaintTargetFieldID As String
        Public ReadOnly SpoolIDFieldID As String
        Public ReadOnly FileHashFieldID As String
        Public ReadOnly ModifiedFieldID As String
        Public ReadOnly ModifiedByFieldID As String
        Public ReadOnly CreatedFieldID As String
        Public ReadOnly CreatedByFieldID As String
        Public ReadOnly EventTypeConfig As clArchiveEventTypeConfig

        Public ReadOnly Property IsValid As Boolean
            Get
                Return ArchiveTable IsNot Nothing
            End Get
        End Property

        Public Sub New(strTableID As String)
            Select Case strTableID
                Case "50", "71", "75"
                    WebPublicDefault = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueCarer.Value
                    TargetTable = xtbl.BE.Table
                    ArchiveTable = xtbl.EB.Table
                    EventTypeTable = xtbl.ET.Table
                Case "20", "70", "76"
                    WebPublicDefault = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueContract.Value
                    TargetTable = xtbl.VT.Table
                    ArchiveTable = xtbl.EV.Table
                    EventTypeTable = xtbl.ES.Table
                Case "80"
                    WebPublicDefault = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueContract.Value
                    TargetTable = xtbl.BN.Table
                    ArchiveTable = xtbl.EV.Table
                    EventTypeTable = xtbl.ES.Table
                    KeyFieldID = "70610"
                Case "10", "72", "74"
                    WebPublicDefault = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueCustomer.Value
                    TargetTable = xtbl.KU.Table
                    ArchiveTable = xtbl.EK.Table
                    EventTypeTable = xtbl.EU.Table
                Case "B0"
                    WebPublicDefault = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValuePerson.Value
                    TargetTable = xtbl.AD.Table
                    ArchiveTable = xtbl.EK.Table
                    EventTypeTable = xtbl.EU.Table
                    KeyFieldID = "726B0"
                Case "13", "7A", "7B"
                    WebPublicDefault = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueProspect.Value
                    TargetTable = xtbl.ID.Table
                    ArchiveTable = xtbl.EI.Table
                    EventTypeTable = xtbl.EN.Table
                ' This case sets no WebPublicDefault, so the value stays False.
                Case "21"
                    TargetTable = xtbl.PR.Table
                    ArchiveTable = xtbl.EV.Table
                    EventTypeTable = xtbl.ES.Table
                    KeyFieldID = "70999"
                Case "28"
                    TargetTable = xtbl.VT.Table
                    ArchiveTable = xtbl.VD.Table
                    KeyFieldID = "28620"
                    Return
                Case "27"
                    TargetTable = xtbl.PR.Table
                    ArchiveTable = xtbl.PD.Table
                    KeyFieldID = "27999"
                    Return
                Case "55"
                    TargetTable = xtbl.BE.Table
                    ArchiveTable = xtbl.DO.Table
                    KeyFieldID = "50000"
                    Return
                Case Else
                    Return
            End Select

            ' Configs without an explicit key field use archive table ID, "6", target table ID; an
            ' archive table "70" with a target table "20" would give "70620".
            If String.IsNullOrEmpty(KeyFieldID) Then
                KeyFieldID = ArchiveTable.TableID & "6" & TargetTable.TableID
            End If
            ' The remaining IDs are the archive table ID plus a fixed suffix, for example
            ' StartDateFieldID "70002" for archive table "70".
            StartDateFieldID = ArchiveTable.TableID & "002"
            EndDateFieldID = ArchiveTable.TableID & "003"
            ' The event field uses "6" followed by the event-type table's ID, in the same way as
            ' the derived key field.
            EventFieldID = ArchiveTable.TableID & "6" & EventTypeTable.TableID
            ReportIDFieldID = ArchiveTable.TableID & "690"
            SpoolIDFieldID = ArchiveTable.TableID & "6C5"
            SubjectFieldID = ArchiveTable.TableID & "005"
            DescriptionFieldID = ArchiveTable.TableID & "006"
            FileFieldID = ArchiveTable.TableID & "007"
            PropertyFieldID = ArchiveTable.TableID & "802"
            ScanDateFieldID = ArchiveTable.TableID & "803"
            WebPublicFieldID = ArchiveTable.TableID & "804"
            InboundFieldID = ArchiveTable.TableID & "805"
            SourceTableFieldID = ArchiveTable.TableID & "806"
            SourceIDFieldID = ArchiveTable.TableID & "807"
            SourceOwnerFieldID = ArchiveTable.TableID & "808"
            DMSTypFieldID = ArchiveTable.TableID & "809"
            ScanIDFieldID = ArchiveTable.TableID & "810"
            EventClassFieldID = ArchiveTable.TableID & "811"
            StatusFieldID = ArchiveTable.TableID & "812"
            AssignedFieldID = ArchiveTable.TableID & "813"
            RequestToFieldID = ArchiveTable.TableID & "814"
            SeverityFieldID = ArchiveTable.TableID & "815"
            MassActionRunIDFieldID = ArchiveTable.TableID & "817"
            ComplaintTargetFieldID = ArchiveTable.TableID & "818"
            FileHashFieldID = ArchiveTable.TableID & "822"
            ModifiedFieldID = ArchiveTable.TableID & "907"
            ModifiedByFieldID = ArchiveTable.TableID & "908"
            CreatedFieldID = ArchiveTable.TableID & "903"
            CreatedByFieldID = ArchiveTable.TableID & "904"
            EventTypeConfig = New clArchiveEventTypeConfig(EventTypeTable)
        End Sub

        ''' <summary>
        ''' Holds the event-type table and its field IDs, each being the table's ID plus a fixed
        ''' suffix from 801 to 804.
        ''' </summary>
        Public Class clArchiveEventTypeConfig
            Public ReadOnly Table As mdFieldmap.TableMap.Entry
            Public ReadOnly IsPropertyFieldID As String
            Public ReadOnly PropTypeFieldID As String
            Public ReadOnly PropFreeEntryFieldID As String
            Public ReadOnly CaptionFieldID As String

            Friend Sub New(oTable As mdFieldmap.TableMap.Entry)
                Table = oTable
                IsPropertyFieldID = Table.TableID & "801"
                PropTypeFieldID = Table.TableID & "802"
                PropFreeEntryFieldID = Table.TableID & "803"
                CaptionFieldID = Table.TableID & "804"
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Thrown by the barcode page helpers when a page character or page number has no entry in
    ''' PAGE_ORDER.
    ''' </summary>
    Public Class clPageOrderNotFoundException
        Inherits Exception

        Public Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub

        Public Sub New(strKey As String, strMessage As String)
            MyBase.New(strMessage, Nothing)
        End Sub

        Public Sub New(strKey As String, strMessage As String, innerException As Exception)
            MyBase.New(strMessage, innerException)
        End Sub

    End Class
End Class
