' Represents an archived document or event entry as a row object stored in one of four event
' tables, "72", "70", "71" and "7A". Each FieldIDs attribute binds a property to the matching
' column in each of those tables. Factory picks a nested subclass from the recipient's table ID.
' That subclass fixes TableID, and some subclasses also set TargetTable and rebind TargetID to
' another field. Target and Source convert between clRowIdentifier and the stored key, owner and
' table fields. Save and the four-argument Archive go through an override that recomputes the file
' hash with clArchiveManager before the base save runs.
Imports eAgentur.BKEBase
Imports eAgentur.xtbl
Imports eAgentur.xservice

Imports vb = Microsoft.VisualBasic


<mdColumnStyle.OptIn>
Partial Public Class clEvent : Inherits clRowObjectsBase

    ''' <summary>
    ''' Cached event table ID, filled by the row constructor or lazily from Row. Subclasses override
    ''' TableID with a constant and never read it.
    ''' </summary>
    Private mstrTableID As String


#Region "Imagelist"

    ''' <summary>
    ''' NOTE: When adding new Event classes make sure to add a new case here.
    ''' Otherwise they will not be handled as EventClass in the GUI (event drawing).
    ''' </summary>
    <mdColumnStyle.ColumnStyle(" ")>
    Public ReadOnly Property Icon() As Image
        Get
            ' A "20" target with an empty VertragsNr shows the BN icon. A "10" target whose row
            ' has field 726B0 set (the field Target writes for "B0" recipients) shows the AD icon.
            ' If neither condition holds, control leaves the Select and the target table's own
            ' icon is used.
            Select Case Me.TargetTable.TableID
                Case "20" : If String.IsNullOrEmpty(Me.VertragsNr) Then Return mdGlobals.IconStore.GetImageSmall(xtbl.BN.Table, clIconStore.enIconState.NormalIcon)
                Case "10" : If Not String.IsNullOrEmpty(Me.Row.FieldData("726B0", Nothing).ValueStringNullable) Then Return mdGlobals.IconStore.GetImageSmall(xtbl.AD.Table, clIconStore.enIconState.NormalIcon)
            End Select
            Return mdGlobals.IconStore.GetImageSmall(Me.TargetTable, clIconStore.enIconState.NormalIcon)
        End Get
    End Property

#End Region


    ''' <summary>
    ''' An instance built here has neither a row nor a TableID override, so TableID throws until a
    ''' row is attached.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Resolves the table from the attached row on first access and caches it. With no row and no
    ''' subclass override, it throws and points the caller to Factory.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            If String.IsNullOrEmpty(mstrTableID) AndAlso Me.Row IsNot Nothing Then
                mstrTableID = Me.Row.Table.TableID
            End If
            If String.IsNullOrEmpty(mstrTableID) Then
                Throw New mimevel.common.Exceptions.MimevelException("clEvent nicht direkt erzeugen. Factory() benutzen")
            Else
                Return mstrTableID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Private, so only the nested table subclasses can use it to build blank events; each supplies
    ''' TableID itself.
    ''' </summary>
    Private Sub New(Datablock As clDataBlock)
        MyBase.New(Datablock)
    End Sub


    ''' <summary>
    ''' Wraps an existing row and caches its table ID, so TableID works without a subclass.
    ''' </summary>
    Public Sub New(ByVal Datablock As clDataBlock, oRow As clRowData)
        MyBase.New(Datablock, oRow)
        mstrTableID = oRow.Table.TableID
    End Sub


    ''' <summary>
    ''' Each group accepts the target table ID and the event table IDs, e.g. "10", "72" or "74" all
    ''' give a customer event stored in "72". Unlike the identifier overload, "21" is not mapped
    ''' here. Unknown IDs return Nothing, and Target is left unset.
    ''' </summary>
    Public Shared Function Factory(ByVal DataBlock As clDataBlock, ByVal strTableID As String) As clEvent
        Select Case strTableID
            '' Mitarbeiter
            Case "50", "71", "75"
                Return New clEvent_BE(DataBlock)
            '' Vertrag
            Case "20", "70", "76"
                Return New clEvent_VT(DataBlock)
            '' Kunde
            Case "10", "72", "74"
                Return New clEvent_KU(DataBlock)
            '' Interessent
            Case "13", "7A", "7B"
                Return New clEvent_ID(DataBlock)
            '' Beteiligung
            Case "80"
                Return New clEvent_BN(DataBlock)
            '' Adresse
            Case "B0"
                Return New clEvent_AD(DataBlock)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as above, plus "21" for profile events; Target is then assigned from the
    ''' recipient. Callers must pass a mapped ID, because otherwise oRet stays Nothing and the
    ''' assignment below raises a NullReferenceException.
    ''' </summary>
    Public Shared Function Factory(ByVal DataBlock As clDataBlock, ByVal oRecipient As clRowIdentifier) As clEvent
        Dim oRet As clEvent = Nothing
        Select Case oRecipient.TableID
            '' Mitarbeiter
            Case "50", "71", "75"
                oRet = New clEvent_BE(DataBlock)
            '' Vertrag
            Case "20", "70", "76"
                oRet = New clEvent_VT(DataBlock)
            '' Kunde
            Case "10", "72", "74"
                oRet = New clEvent_KU(DataBlock)
            '' Interessent
            Case "13", "7A", "7B"
                oRet = New clEvent_ID(DataBlock)
            '' Beteiligung
            Case "80"
                oRet = New clEvent_BN(DataBlock)
            '' Adresse
            Case "B0"
                oRet = New clEvent_AD(DataBlock)
            Case "21"
                oRet = New clEvent_PR(DataBlock)
        End Select
        ' Goes through the Target setter, so the key lands in the field that matches the recipient
        ' table.
        oRet.Target = oRecipient
        Return oRet
    End Function


    ''' <summary>
    ''' Draws the next counter value for the key field of this event table and stores it as the row
    ''' key. It needs TableID, so the object must come from Factory or a row.
    ''' </summary>
    Public Function Init() As String

        Me.ID = Me.DataBlock.GetDataEngine.CounterValue(Me.DataBlock, mdGlobals.TableMap(Me.TableID).KeyField)
        Return Me.ID

    End Function

    ''' <summary>
    ''' plausible Defaults setzen
    ''' </summary>
    Public Overrides Sub SetDefaults()

        ' Created keeps the current time, while StartDate gets only today's date at midnight.
        Me.CreatedBy = mdGlobals.User.UserID
        Me.Created = Now
        Me.StartDate = Now.Date
        ' Sets default web visibility from the database settings and the target table for each
        ' event table. BN and PR (table "70") and AD (table "72") set their own TargetTable in
        ' their constructors, so a call here afterwards replaces it with VT or KU.
        Select Case Me.TableID
            Case "71"
                Me.WebPublic = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueCarer.Value
                Me.TargetTable = xtbl.BE.Table
            Case "70"
                Me.WebPublic = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueContract.Value
                Me.TargetTable = xtbl.VT.Table
            Case "72"
                Me.WebPublic = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueCustomer.Value
                Me.TargetTable = xtbl.KU.Table
            Case "7A"
                Me.WebPublic = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValueProspect.Value
                Me.TargetTable = xtbl.ID.Table
        End Select

    End Sub


    ''' <summary>
    ''' Not a mapped column; it is set in code and read by Icon, Target and therefore
    ''' GetTargetCaption.
    ''' </summary>
    Public Property TargetTable As mdFieldmap.TableMap.Entry
    ''' <summary>
    ''' Alias for the base row key.
    ''' </summary>
    Public Property ID() As String
        Get
            Return Me.Key
        End Get
        Set(ByVal Value As String)
            Me.Key = Value
        End Set
    End Property

    ''' <summary>
    ''' The event's own Owner doubles as the target owner, so setting Target also changes the row
    ''' owner.
    ''' </summary>
    Public Property TargetOwner() As String
        Get
            Return Me.Owner
        End Get
        Set(ByVal Value As String)
            Me.Owner = Value
        End Set
    End Property

    'Attribute Ereignisklasse
    <FieldIDs("72811", "70811", "71811", "7A811")>
    <mdColumnStyle.ColumnStyle("Klasse")>
    Public Property EventClass() As enEventClass

    ''' <summary>
    ''' Each FieldIDs list gives the same column in tables 72, 70, 71 and 7A, and each ID starts
    ''' with its table ID; e.g. StartDate is 72002 in table 72 and 70002 in table 70.
    ''' </summary>
    <FieldIDs("72002", "70002", "71002", "7A002")>
    <mdColumnStyle.ColumnStyle("Datum")>
    Public Property StartDate() As Date
    <FieldIDs("72003", "70003", "71003", "7A003")>
    Public Property EndDate() As Date

    ''' <summary>
    ''' The column suffix differs per table here (674, 676, 675, 67B), unlike most other properties.
    ''' </summary>
    <FieldIDs("72674", "70676", "71675", "7A67B")>
    <mdColumnStyle.ColumnStyle("Ereignis")>
    Public Property EventType() As String

    <FieldIDs("72809", "70809", "71809", "7A809")>
    Public Property DMSTyp() As String

    <mdColumnStyle.ColumnStyle("Dokument-Typ")>
    Public ReadOnly Property DokumentType As String
        Get
            ' Shows the lookup description for the code and falls back to the raw code when the
            ' lookup returns Nothing.
            Return If(mdGlobals.LookupList.GetDescription("DMSTyp", Me.DMSTyp), Me.DMSTyp)
        End Get
    End Property

    <mdColumnStyle.ColumnStyle("Beteiligung")>
    Public ReadOnly Property Product As String
        Get
            ' Only contract events (table "70") carry a product; it is the row owner.
            If Me.Table.TableID <> "70" Then Return vbNullString
            Return Me.Owner
        End Get
    End Property

    <mdColumnStyle.ColumnStyle("Vertrag")>
    Public ReadOnly Property VertragsNr As String
        Get
            ' Only contract events expose a contract number, taken from TargetID.
            If Me.Table.TableID <> "70" Then Return Nothing
            Return Me.TargetID
        End Get
    End Property

    <FieldIDs("72005", "70005", "71005", "7A005")>
    Public Property Subject() As String
    <mdColumnStyle.ColumnStyle("Betreff")>
    Public ReadOnly Property Caption() As String
        Get
            ' For complaints, Subject holds an AnfrageTyp code, which is shown as its description
            ' when one exists.
            If Me.EventClass = enEventClass.enComplaint Then
                Return If(mdGlobals.LookupList.GetDescription("AnfrageTyp", Me.Subject), Me.Subject)
            Else
                Return Me.Subject
            End If
        End Get
    End Property

    <FieldIDs("72804", "70804", "71804", "7A804")>
    <mdColumnStyle.ColumnStyle("Öffentlich")>
    Public Property WebPublic() As Boolean
    <FieldIDs("72805", "70805", "71805", "7A805")>
    <mdColumnStyle.ColumnStyle("Eingehend")>
    Public Property Inbound() As Boolean
    <FieldIDs("72903", "70903", "71903", "7A903")>
    <mdColumnStyle.ColumnStyle("Erstellt")>
    Public Property Created() As Date
    <FieldIDs("72904", "70904", "71904", "7A904")>
    <mdColumnStyle.ColumnStyle("Erstellt von")>
    Public Property CreatedBy() As String
    <FieldIDs("72814", "70814", "71814", "7A814")>
    <mdColumnStyle.ColumnStyle("Anfrage an")>
    Public Property RequestFor() As String
    <FieldIDs("72812", "70812", "71812", "7A812")>
    <mdColumnStyle.ColumnStyle("Status", AdditionalParameters:="Lookup,EreignisStatus")>
    Public Property Status() As Integer?
    <FieldIDs("72813", "70813", "71813", "7A813")>
    <mdColumnStyle.ColumnStyle("Zugewiesen")>
    Public Property Assigned() As String
    <FieldIDs("72815", "70815", "71815", "7A815")>
    <mdColumnStyle.ColumnStyle("Beschwerdegrad")>
    Public Property Serverity() As Integer?
    <mdColumnStyle.ColumnStyle("Datei")>
    Public ReadOnly Property ShortFileName() As String
        Get
            ' Strips the directory by the last backslash, e.g. "C:\scan\a.pdf" gives "a.pdf".
            ' Names that are empty or have no backslash are returned unchanged; forward slashes
            ' are not split.
            If String.IsNullOrEmpty(Me.Filename) OrElse Not Me.Filename.Contains("\") Then Return Me.Filename
            Return Me.Filename.Substring(Me.Filename.LastIndexOf("\"c) + 1)
        End Get
    End Property

    <FieldIDs("72007", "70007", "71007", "7A007")>
    Public Property Filename() As String
    <FieldIDs("72803", "70803", "71803", "7A803")>
    <mdColumnStyle.ColumnStyle("Scan-Datum")>
    Public Property ScanDate() As Date
    <FieldIDs("72810", "70810", "71810", "7A810")>
    <mdColumnStyle.ColumnStyle("ScanID")>
    Public Property ScanID() As String
    <FieldIDs("72006", "70006", "71006", "7A006")>
    <mdColumnStyle.ColumnStyle("Bemerkung")>
    Public Property Description() As String
    <FieldIDs("72821", "70821", "71821", "7A821")>
    <mdColumnStyle.ColumnStyle("BelegNr")>
    Public Property DocumentNo() As String

    ''' <summary>
    ''' Overridable so that AD, BN and PR can bind the target key to a different column through
    ''' FieldID.
    ''' </summary>
    <FieldIDs("72610", "70620", "71650", "7A613")>
    Public Overridable Property TargetID() As String
    Public Property Target() As clRowIdentifier
        Get
            ' Built from the current fields; the table comes from TargetTable and not from a
            ' stored column.
            Return New clRowIdentifier(Me.TargetID, Me.TargetOwner, Me.TargetTable)
        End Get
        Set(ByVal Value As clRowIdentifier)
            ' Nothing clears the key and owner but leaves TargetTable as it is.
            If Value Is Nothing Then
                Me.TargetID = vbNullString
                Me.TargetOwner = vbNullString
            Else
                ' For "21", "80" and "B0", TargetID stays empty; "80" and "B0" write the key
                ' straight into 70610 or 726B0 instead.
                Select Case Value.TableID
                    Case "21"
                        Me.TargetID = Nothing
                    Case "80"
                        Me.SetField(New clRowData.clFieldData("70610", Value.Key))
                        Me.TargetID = Nothing
                    Case "B0"
                        Me.SetField(New clRowData.clFieldData("726B0", Value.Key))
                        Me.TargetID = Nothing
                    Case Else
                        ' Other table IDs are still stored after logging, so unexpected targets
                        ' are recorded but not rejected.
                        If Not Value.TableID.IsAnyOf({"10", "13", "20", "50"}) Then
                            mdTracer.DebugAssert(True, "wrong tabelid " & Value.TableID & " for setting event target")
                            mdLogger.LogError("clEvent:SetTarget", "wrong tabelid " & Value.TableID & " for setting event target", Nothing)
                        End If
                        Me.TargetID = Value.Key
                End Select
                ' The owner is copied for every non-Nothing target, including the special cases
                ' above.
                Me.TargetOwner = Value.Owner
            End If
        End Set
    End Property

    <FieldIDs("72807", "70807", "71807", "7A807")>
    Public Overridable Property SourceID() As String
    <FieldIDs("72808", "70808", "71808", "7A808")>
    Public Overridable Property SourceOwner() As String
    <FieldIDs("72806", "70806", "71806", "7A806")>
    Public Overridable Property SourceTable() As String
    Public Property Source() As clRowIdentifier
        Get
            Return New clRowIdentifier(Me.SourceID, Me.SourceOwner, Me.SourceTable)
        End Get
        Set(ByVal Value As clRowIdentifier)
            ' An identifier rejected by mdTools.IsValidIdentifier clears all three source fields
            ' instead of storing part of it.
            If Not mdTools.IsValidIdentifier(Value) Then
                Me.SourceID = vbNullString
                Me.SourceOwner = vbNullString
                Me.SourceTable = vbNullString
            Else
                Me.SourceID = Value.Key
                Me.SourceOwner = Value.Owner
                Me.SourceTable = Value.TableID
            End If
        End Set
    End Property


    Public Function GetFileName(strSuffix As String, strType As String) As String

        Dim strFN As String
        ' Accepts the type with or without a leading dot, e.g. ".pdf" and "pdf" both give "pdf".
        strType = strType.TrimStart("."c)

        ' Gets the storage directory for this event, then checks it with CheckPath before building
        ' the name.
        strFN = clArchiveStorage.FormatFinalStorageFileName(Me.Identifier, strSuffix, strType)
        If mdTools.CheckPath(strFN, True, Nothing) Then
            ' Example: ID "123", suffix "scan" and type "pdf" give "<dir>123_scan.pdf", so ID
            ' should already be set, e.g. by Init. An empty string signals that the path check
            ' failed.
            Return strFN & Me.ID & "_" & strSuffix & "." & strType
        End If
        Return String.Empty

    End Function


    Public Function Archive(strFN As String, strEvent As String, strSubject As String, strDescription As String, strTarget As String, strOwner As String,
                            Optional dDate As Date = #12:00:00 AM#, Optional clAdditional As Collection = Nothing) As clRowIdentifier

        ' Writes TargetID directly, bypassing the table routing in the Target setter.
        Me.Filename = strFN
        Me.EventType = strEvent
        Me.Subject = strSubject
        Me.Description = strDescription
        Me.TargetID = strTarget
        Me.TargetOwner = strOwner

        ' The default #12:00:00 AM# equals Nothing, so omitting dDate keeps the StartDate already
        ' set, e.g. by SetDefaults.
        If dDate <> Nothing Then
            Me.StartDate = dDate
        End If

        ' The key returned by Save becomes the identifier of the archived entry.
        Return New clRowIdentifier(Me.Save(clAdditional), Me.Owner, Me.Table)

    End Function

#Region "Archivieren mit File schon angelegt"

    ''' <summary>
    ''' File wurde schon von außerhalb angelegt
    ''' </summary>
    Public Function Archive(Optional clAdditional As Collection = Nothing) As clRowIdentifier
        Return New clRowIdentifier(Me.Save(clAdditional), Me.Owner, Me.Table)
    End Function

#End Region


    Friend Overrides Function Save(oDataBlock As clDataBlock, Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        ' The hash is recomputed before saving so the stored row carries the hash of the current
        ' file.
        UpdateFileHash()

        Return MyBase.Save(oDataBlock, strUserName, oSaveSession)
    End Function
    Public Overrides Function Save(Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        ' Same order as above; the base save itself runs through SaveWithoutFileHashUpdate.
        UpdateFileHash()

        Return SaveWithoutFileHashUpdate(strUserName, oSaveSession)
    End Function

    ''' <summary>
    ''' NOTE: When using this function, Make sure to update the hash manually afterwards
    ''' (to make sure it's done in case something goes wrong).
    ''' </summary>
    Friend Function SaveWithoutFileHashUpdate(Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        Return MyBase.Save(strUserName, oSaveSession)
    End Function

    Public Sub UpdateFileHash()
        ' Works on the underlying row, so Row must be present.
        clArchiveManager.UpdateFileHash(Me.Row)
    End Sub


#Region "Table Derivatives"

    '' Kunde
    Public Class clEvent_KU : Inherits clEvent
        Public Overrides ReadOnly Property TableID As String
            Get
                ' Customer events are stored in table "72".
                Return "72"
            End Get
        End Property

        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
        End Sub
    End Class

    '' Adresse
    Public Class clEvent_AD : Inherits clEvent_KU

        ''' <summary>
        ''' Inherits the customer table "72" but targets addresses, with web visibility from the
        ''' person default.
        ''' </summary>
        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
            Me.WebPublic = mdGlobals.Settings.DBProps.DMSArchiveWebPublicDefaultValuePerson.Value
            Me.TargetTable = xtbl.AD.Table
        End Sub

        ''' <summary>
        ''' Binds the key to 726B0, the field Target fills for "B0" recipients and the one Icon
        ''' checks.
        ''' </summary>
        <FieldID("726B0")>
        Public Overrides Property TargetID As String

    End Class

    ''Vertrag
    Public Class clEvent_VT : Inherits clEvent
        Public Overrides ReadOnly Property TableID As String
            Get
                Return "70"
            End Get
        End Property

        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
        End Sub
    End Class

    '' Beteiligung = Person im Vertrag
    Public Class clEvent_BN : Inherits clEvent_VT

        ''' <summary>
        ''' Stored in contract table "70" with a BN target.
        ''' </summary>
        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
            Me.TargetTable = xtbl.BN.Table
        End Sub

        '' Target im Vertrag
        <FieldID("70610")>
        Public Overrides Property TargetID As String
        ''' <summary>
        ''' Field 70710 starts with the KU table's default owner.
        ''' </summary>
        <FieldID("70710")>
        Public Property T10Owner As String = xtbl.KU.Table.DefaultOwner
    End Class

    '' Profil
    Public Class clEvent_PR : Inherits clEvent_VT

        ''' <summary>
        ''' Stored in contract table "70"; its key binds to 70999.
        ''' </summary>
        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
            Me.TargetTable = xtbl.PR.Table
        End Sub

        '' Target im Vertrag
        <FieldID("70999")>
        Public Overrides Property TargetID As String

    End Class


    '' Mitarbeiter
    Public Class clEvent_BE : Inherits clEvent
        Public Overrides ReadOnly Property TableID As String
            Get
                ' Employee events are stored in table "71".
                Return "71"
            End Get
        End Property

        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
        End Sub
    End Class


    ''Interessent
    Public Class clEvent_ID : Inherits clEvent
        Public Overrides ReadOnly Property TableID As String
            Get
                ' Prospect events are stored in table "7A".
                Return "7A"
            End Get
        End Property

        Public Sub New(Datablock As clDataBlock)
            MyBase.New(Datablock)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' EventClass is mapped to the x811 columns, so these numbers are what those fields hold. The
    ''' Description attributes give the German display text.
    ''' </summary>
    Public Enum enEventClass
        <System.ComponentModel.Description("Ereignis")> enEvent = 0
        <System.ComponentModel.Description("Eigenschaft")> enProperty = 1
        <System.ComponentModel.Description("Beschwerde")> enComplaint = 2
        <System.ComponentModel.Description("Pflichtdokument")> enMandatoryDoc = 3
        <System.ComponentModel.Description("Beleg")> enReceipt = 4
        <System.ComponentModel.Description("Ticketanhang")> enTicketAttachment = 5
    End Enum

    Public Function GetTargetCaption() As String
        ' Resolves the caption through DataBlock from the identifier built by Target, so it
        ' depends on TargetTable being set.
        Return DataBlock.GetRecordCaption(Me.Target)
    End Function


End Class
