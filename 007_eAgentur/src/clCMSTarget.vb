''' <summary>
''' Models configuration entries whose local copy is compared with the server and a Git repository,
''' plus helper types for that comparison. clConfigurationElement derives a German status text from
''' its local and Git hashes and file names, resolves owner and table from its path, and loads its
''' local row or rows from a clDataBlock on request to build config XML and modification data.
''' clGitLabCommitElement and clGitLabCommitedFile hold one GitLab commit and its files, and
''' clConfigurationManagementApplyResult collects the outcome of applying changes. clConfigElement
''' and clLocalConfigElement carry element and hash values, the former bound to table fields.
''' Properties marked ColumnStyle carry a caption and width for display, and NoColumn ones are
''' excluded.
''' </summary>
Public Class clConfigurationElement
    Implements ICheckableRow
    Private mbChecked As Boolean = False
    ''' <summary>
    ''' Set once Modified or ModifiedBy has been computed or assigned, so the cached value is
    ''' returned from then on, even when it is Nothing.
    ''' </summary>
    Private mbModifiedSet As Boolean = False
    Private mbModifiedBySet As Boolean = False
    Private mdModifed As Date?
    Private mstrModifiedBy As String = Nothing
    ''' <summary>
    ''' Local data is either one row or a list of rows; every reader below checks the single row
    ''' first.
    ''' </summary>
    Private moRowLocal As clRowData = Nothing
    Private moRowsLocal As New List(Of clRowData)
    Private mbFilledLocalData As Boolean = False

    Public Property Checked As Boolean Implements ICheckableRow.Checked
        Get
            Return mbChecked
        End Get
        Set(value As Boolean)
            mbChecked = value
        End Set
    End Property
    <ColumnStyle(FriendlyName:="Status", Width:=100)>
    Public ReadOnly Property Status As String
        Get
            ' For documents, no local name means server only, and a missing server name or Git
            ' hash means local only. Matching hashes mean OK; otherwise a child returns its
            ' parent's status, and a differing server name marks a rename. The two "new" cases
            ' here never get the obsolete-on-server suffix.
            If Me.IsFile Then
                If IsEmpty(FileNameLocal) Then
                    Return "Neu Server"
                ElseIf IsEmpty(FileNameServer) OrElse IsEmpty(HashGit) Then
                    Return "Neu Lokal"
                ElseIf HashLocal = HashGit Then
                    Return "OK" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                ElseIf ParentElement IsNot Nothing Then
                    Return ParentElement.Status
                ElseIf FileNameServer <> FileNameLocal Then
                    Return "Veränderung (Name geändert)" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                Else
                    Return "Veränderung" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                End If
            Else
                ' Other elements are judged by hashes alone: no local hash means server only,
                ' split by DeletedLocal, and no Git hash means local only.
                If String.IsNullOrEmpty(HashLocal) AndAlso DeletedLocal Then
                    Return "Neu Server (Lokal gelöscht)" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                ElseIf String.IsNullOrEmpty(HashLocal) Then
                    Return "Neu Server" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                ElseIf String.IsNullOrEmpty(HashGit) Then
                    Return "Neu Lokal" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                ElseIf HashLocal = HashGit Then
                    Return "OK" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                ElseIf FileNameServer <> FileNameLocal Then
                    Return "Veränderung (Name geändert)" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                Else
                    Return "Veränderung" & If(ObsoleteOnServer, " (Sollte am Server gelöscht werden)", "")
                End If
            End If
        End Get
    End Property

    <NoColumn>
    Public Property FileNameServer As String
    <NoColumn>
    Public Property FileNameLocal As String
    <NoColumn>
    Public Property DeletedLocal As Boolean = False

    <NoColumn>
    Public Property IsFile As Boolean = False
    <NoColumn>
    Public Property ObsoleteOnServer As Boolean = False

    <ColumnStyle(FriendlyName:="Name", Width:=350)>
    Public ReadOnly Property FileName As String
        Get
            ' The server name wins; the local name is used only when IsNotEmpty rejects the server
            ' name.
            If IsNotEmpty(FileNameServer) Then
                Return FileNameServer
            Else
                Return FileNameLocal
            End If
        End Get
    End Property
    <ColumnStyle(FriendlyName:="Hash lokal", Width:=100)>
    Public Property HashLocal As String
    <ColumnStyle(FriendlyName:="Hash git", Width:=100)>
    Public Property HashGit As String
    <ColumnStyle(FriendlyName:="Owner", Width:=100)>
    Public ReadOnly Property Owner As String
        Get
            ' Children always report their parent's owner, so a whole group shows one owner.
            If Me.ParentElement IsNot Nothing Then
                Return Me.ParentElement.Owner
            ElseIf Me.FileName.StartsWith("ixberen/product/") Then
                ' A MandatorConfig.xml below the product prefix counts as System rather than as a
                ' product owner.
                If FileName.EndsWith("MandatorConfig.xml") Then
                    Return "System"
                Else
                    ' Takes the path segment right after the prefix, e.g. prefix & "abc/x.xml"
                    ' gives "abc".
                    Return FileName.Substring("ixberen/product/".Length, FileName.IndexOf("/"c, "ixberen/product/".Length) - "ixberen/product/".Length)
                End If
            Else
                Return "System"
            End If
        End Get

    End Property

    <ColumnStyle(FriendlyName:="Entity", Width:=75)>
    Public ReadOnly Property Entity As String
        Get
            If IsFile Then
                Return "document"
            Else
                ' Any failure to map the path to a table yields an empty entity, so reading this
                ' column does not throw.
                Try
                    Return mdConfigurationManagement.GetTableFromPath(FileName).Entity
                Catch ex As Exception
                    Return ""
                End Try
            End If

        End Get
    End Property
    ''' <summary>TableID der Tabelle, die der Pfad des Elements zeigt (TablePathMapping).</summary>
    <NoColumn>
    Public ReadOnly Property TableID As String
        Get
            Return mdConfigurationManagement.GetTableFromPath(If(FileName, "")).TableID
        End Get
    End Property
    ''' <summary>"CMS" für Elemente unter einem cms-Ordner, sonst die Entity der Tabelle.</summary>
    <NoColumn>
    Public ReadOnly Property TableName As String
        Get
            Return If(If(FileName, "").Contains("/cms/"), "CMS", Entity)
        End Get
    End Property
    ''' <summary>Kennung der Daten: der Dateiname ohne Pfad und Endung (bei CMS-Dateien die Dateisequenz).</summary>
    <NoColumn>
    Public ReadOnly Property DataIdent As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(If(FileName, ""))
        End Get
    End Property
    <NoColumn>
    Public ReadOnly Property ElementId As String
        Get
            Return DataIdent
        End Get
    End Property
    <ColumnStyle(FriendlyName:="Beschreibung", Width:=100)>
    Public Property Information As String
    <ColumnStyle(FriendlyName:="Geändert am", Width:=100)>
    Public ReadOnly Property Modified As DateTime?
        Get
            ' Computed on first read only; rows loaded or replaced afterwards do not change the
            ' cached result unless SetModified is called.
            If Not mbModifiedSet Then
                If moRowLocal IsNot Nothing Then
                    ' A single row contributes the latest date found in it and, recursively, in
                    ' its sub rows.
                    mdModifed = GetMaxModifiedDate(moRowLocal)
                ElseIf moRowsLocal.Count > 0 Then
                    ' For a list, only the rows' own Modified values are compared; their sub rows
                    ' are not searched.
                    mdModifed = moRowsLocal.Max(Function(rdTest) rdTest.Modified)
                Else
                    mdModifed = Nothing
                End If

                mbModifiedSet = True
            End If
            Return mdModifed
        End Get
    End Property

    ''' <summary>
    ''' Overrides the computed value and stops any later computation from local rows.
    ''' </summary>
    Public Sub SetModified(dModified As DateTime?)
        mdModifed = dModified
        mbModifiedSet = True
    End Sub

    <ColumnStyle(FriendlyName:="Geändert von", Width:=150)>
    Public ReadOnly Property ModifiedBy As String
        Get
            If Not mbModifiedBySet Then
                If moRowLocal IsNot Nothing Then
                    mstrModifiedBy = moRowLocal.ModifiedBy
                ElseIf moRowsLocal.Count > 0 Then
                    ' Picks the first row whose Modified equals the latest Modified in the list;
                    ' MakeBool turns the nullable comparison into a Boolean. If no row matches,
                    ' the value stays Nothing but is still marked as set.
                    Dim rdModified As clRowData = moRowsLocal.Find(Function(rd) MakeBool(rd.Modified = moRowsLocal.Max(Function(rdTest) rdTest.Modified)))
                    If rdModified IsNot Nothing Then
                        mstrModifiedBy = rdModified.ModifiedBy
                    End If

                End If
                mbModifiedBySet = True
            End If
            Return mstrModifiedBy
        End Get
    End Property

    Public Sub SetModifiedBy(strModifiedBy As String)
        mstrModifiedBy = strModifiedBy
        mbModifiedBySet = True
    End Sub

    ''' <summary>
    ''' Loads local data from oDataBlock if one is given, then returns the single row, which is
    ''' Nothing when the element resolved to a list.
    ''' </summary>
    Public Function GetLocalRow(oDataBlock As clDataBlock) As clRowData
        FillLocalData(oDataBlock)
        Return moRowLocal
    End Function

    ''' <summary>
    ''' Replaces the row without resetting the cached Modified or ModifiedBy values.
    ''' </summary>
    Public Sub SetLocalRow(oRow As clRowData)
        moRowLocal = oRow
    End Sub
    ''' <summary>
    ''' Same as GetLocalRow but returns the list slot, which starts as an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetLocalRows(oDataBlock As clDataBlock) As List(Of clRowData)
        FillLocalData(oDataBlock)
        Return moRowsLocal
    End Function

    Public Sub SetLocalRows(oRows As List(Of clRowData))
        moRowsLocal = oRows

    End Sub
    <NoColumn>
    Public Property RowServer As clRowData = Nothing

    <NoColumn>
    Public Property RowsServer As New List(Of clRowData)
    <NoColumn>
    Public Property DataLocal As String = Nothing
    <NoColumn>
    Public Property DataServer As String = Nothing

    ''' <summary>
    ''' Output priority: the single row's XML, then the combined XML of a non-empty row list, then
    ''' the raw DataLocal text.
    ''' </summary>
    Public Function GetLocalXML(Optional oDataBlock As clDataBlock = Nothing) As String
        FillLocalData(oDataBlock)
        If moRowLocal IsNot Nothing Then
            Return moRowLocal.ToConfigXML()
        ElseIf moRowsLocal IsNot Nothing AndAlso moRowsLocal.Count > 0 Then
            Return clRowData.RowListToConfigXML(moRowsLocal)
        Else
            Return MakeText(Me.DataLocal)
        End If
    End Function

    Private Sub FillLocalData(oDataBlock As clDataBlock)
        ' Without a data block nothing is loaded. The runtime type of FindLocalConfigElement's
        ' result decides which slot is filled; any other result leaves both slots as they are.
        If Not mbFilledLocalData AndAlso oDataBlock IsNot Nothing Then
            Dim oCfg = FindLocalConfigElement(oDataBlock, Me.FileNameLocal)
            If TypeOf oCfg Is clRowData Then
                moRowLocal = DirectCast(oCfg, clRowData)
            ElseIf TypeOf oCfg Is List(Of clRowData) Then
                moRowsLocal = DirectCast(oCfg, List(Of clRowData))
            End If
        End If
    End Sub

    <NoColumn>
    Public Property RealFileElements As New List(Of clConfigurationElement)
    <NoColumn>
    Public Property ParentElement As clConfigurationElement
    ''' <summary>
    ''' Calls GetLocalXML without a data block, so it shows only data already loaded or set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return FileName & vbCrLf & GetLocalXML()
    End Function

    ''' <summary>
    ''' Returns the latest date of a row and all nested sub rows, skipping Nothing values; e.g. a
    ''' row with no date and sub rows dated 1.2. and 3.4. yields 3.4.
    ''' </summary>
    Private Function GetMaxModifiedDate(oRow As clRowData) As Date?
        Dim dResult As Date? = oRow.Modified
        If oRow.SubRows IsNot Nothing AndAlso oRow.SubRows.Count > 0 Then
            For Each rdTest In oRow.SubRows
                Dim dTest = GetMaxModifiedDate(rdTest)
                If dResult.HasValue AndAlso dTest.HasValue Then
                    dResult = Max(dResult.Value, dTest.Value)
                ElseIf Not dResult.HasValue AndAlso dTest.HasValue Then
                    dResult = dTest
                End If
            Next
        End If
        Return dResult
    End Function

    ''' <summary>
    ''' Drops the server rows but leaves DataServer untouched.
    ''' </summary>
    Friend Sub ClearServerData()
        RowServer = Nothing
        RowsServer.Clear()
    End Sub

End Class

''' <summary>
''' Holds one GitLab commit for display, with line breaks converted to CRLF and a release marker
''' line removed from the shown message.
''' </summary>
Public Class clGitLabCommitElement
    Inherits clCheckableNotifyRow
    ''' <summary>
    ''' Filled by callers; the constructor does not populate it.
    ''' </summary>
    Public Files As New List(Of clGitLabCommitedFile)
    Sub New(oCommit As mimevel.apiclient.gitlab.commit.post.Response)
        Me.Sha = TranslateLfToCrLf(MakeText(oCommit.id))
        Me.Created = MakeDate(oCommit.created_at)
        Me.RealMessage = TranslateLfToCrLf(oCommit.message)
        ' Message starts as the full text and is only shortened below; RealMessage always keeps
        ' the full converted text.
        Me.Message = Me.RealMessage
        ' Static, so the compiled pattern is built once and shared by all instances. It matches
        ' one of three keywords next to a number shaped like 1.23.4567, in either order.
        Static regex As New Text.RegularExpressions.Regex("(ixberen|dalmeria|xpectolive)\s\d\.\d{2}\.\d{4}|\d\.\d{2}\.\d{4}\s(ixberen|dalmeria|xpectolive)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)
        ' Only multi-line messages are shortened, which is why the CRLF conversion above must
        ' happen first.
        If Me.RealMessage.Contains(vbCrLf) Then
            ' If the first line is the marker, Message keeps the text from the first line break
            ' on, including that break. Otherwise, if the part from the last line break matches,
            ' Message keeps only the text before it.
            If regex.IsMatch(Me.RealMessage.Substring(0, Me.RealMessage.IndexOf(vbCrLf))) Then
                Me.Message = Me.RealMessage.Substring(Me.RealMessage.IndexOf(vbCrLf))
            ElseIf regex.IsMatch(Me.RealMessage.Substring(Me.RealMessage.LastIndexOf(vbCrLf))) Then
                Me.Message = Me.RealMessage.Substring(0, Me.RealMessage.LastIndexOf(vbCrLf))
            End If
        End If

        Me.Author = TranslateLfToCrLf(oCommit.author_name)
    End Sub

    <ColumnStyle(FriendlyName:="Commit Message", Width:=200)>
    Public Property Message As String
    <ColumnStyle(FriendlyName:="Erstellt", Width:=80)>
    Public Property Created As Date
    <ColumnStyle(FriendlyName:="Autor", Width:=80)>
    Public Property Author As String
    <ColumnStyle(FriendlyName:="Commit Hash", Width:=80)>
    Public Property Sha As String

    <NoColumn>
    Public Property RealMessage As String
End Class

Public Class clGitLabCommitedFile
    Sub New(strFileName As String, bAdded As Boolean, bDeleted As Boolean)
        Me.FileName = strFileName
        Me.Added = bAdded
        Me.Deleted = bDeleted
    End Sub

    <ColumnStyle(FriendlyName:="Änderung", Width:=60)>
    Public ReadOnly Property Status As String
        Get
            ' Added is checked before Deleted, so a file flagged as both reports the added text.
            If Me.Added Then
                Return _T("")
            ElseIf Me.Deleted Then
                Return _T("")
            Else
                Return _T("")
            End If
        End Get
    End Property

    <ColumnStyle(FriendlyName:="Dateiname", Width:=400)>
    Public Property FileName As String
    <NoColumn>
    Public Property Added As Boolean
    <NoColumn>
    Public Property Deleted As Boolean
End Class

''' <summary>
''' Collects counts, new rows, errors and unresolved references produced while applying
''' configuration changes.
''' </summary>
Public Class clConfigurationManagementApplyResult
    Private mColNewProductsForWebServer As New List(Of clRowIdentifier)
    Private mColNewCMSElements As New List(Of clRowIdentifier)
    Private mColErrors As New List(Of clErrorInformation)
    Private mColUnfoundFileSquences As New List(Of String)
    Private mColUnfoundFileDataRecords As New List(Of String)
    Private mColUnknownCMSTargets As New Dictionary(Of String, List(Of String))
    Private mColInvalidRowIds As New Dictionary(Of String, List(Of clRowIdentifier))
    ''' <summary>
    ''' Only the list reference is read-only; callers add to the returned collections directly.
    ''' </summary>
    Public ReadOnly Property NewProductsForWebServer As List(Of clRowIdentifier)
        Get
            Return mColNewProductsForWebServer
        End Get
    End Property
    Public ReadOnly Property NewCMSElements As List(Of clRowIdentifier)
        Get
            Return mColNewCMSElements
        End Get
    End Property
    Public ReadOnly Property ApplyErrors As List(Of clErrorInformation)
        Get
            Return mColErrors
        End Get
    End Property
    ''' <summary>
    ''' Flag carried in the result for callers to read; nothing in this class acts on it.
    ''' </summary>
    Public Property RefreshLocalHash As Boolean

    ''' <summary>
    ''' Counter starting at zero that callers increase per applied change.
    ''' </summary>
    Public Property Changes As Integer = 0

    Public ReadOnly Property UnfoundFileSequences As List(Of String)
        Get
            Return mColUnfoundFileSquences
        End Get
    End Property
    Public ReadOnly Property UnknownCMSTargets As Dictionary(Of String, List(Of String))
        Get
            Return mColUnknownCMSTargets
        End Get
    End Property

    Public ReadOnly Property UnfoundFileDataRecords As List(Of String)
        Get
            Return mColUnfoundFileDataRecords
        End Get
    End Property

    Public ReadOnly Property InvalidRowIds As Dictionary(Of String, List(Of clRowIdentifier))
        Get
            Return mColInvalidRowIds
        End Get
    End Property

End Class

''' <summary>
''' Binds element name, hash and branch to the fields of the table returned by TableID through
''' FieldID attributes.
''' </summary>
Public Class clConfigElement
    Inherits clRowObjectsBase

    Public Sub New()
        ' Every constructor resets FoundOnGit, so a new instance starts as not matched in Git.
        FoundOnGit = False
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        FoundOnGit = False

    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
        FoundOnGit = False
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "9V"
        End Get
    End Property

    <FieldID("9V800")>
    Public Property Element As String

    <FieldID("9V801")>
    Public Property Hash As String

    <FieldID("9V802")>
    Public Property Branch As String

    ''' <summary>
    ''' Friend and without a FieldID, so it is runtime state only and not part of the table row.
    ''' </summary>
    Friend Property FoundOnGit As Boolean
End Class

''' <summary>
''' Plain pair of element and hash for local entries, with no table binding.
''' </summary>
Public Class clLocalConfigElement
    Public Sub New()
    End Sub

    Public Sub New(strElement As String, strHash As String)
        Me.Element = strElement
        Me.Hash = strHash
    End Sub
    Public Property Element As String
    Public Property Hash As String

End Class
