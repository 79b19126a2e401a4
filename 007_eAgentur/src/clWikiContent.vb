' Models a wiki page (table Y1) and its content versions (table Y2). Each content row is sorted by
' VersionNo into the page's Draft (negative), Current (equal to the page's VersionNo) or History
' (anything else). Edits go to the Draft through UpdateDraft. PublishDraft promotes the Draft,
' moves the old Current into History and clones a fresh Draft. Save and Delete write the page and
' its content rows in bulk batches.
Imports mimevel.common.Exceptions

<TableID("Y1")>
Public Class clWikiPage
    Inherits clRowObjectsBase
    #Region "IDatablockItemExt"

    ''' <summary>
    ''' Filled only by SetContentRow, from sub-rows or from FillContent.
    ''' </summary>
    Public Current As clWikiContent
    Public Draft As clWikiContent
    Public History As New List(Of clWikiContent)

    #End Region


    #Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub
    Public Sub New(oDataBlock As clDataBlock, strID As String, strOwner As String)
        MyBase.New(oDataBlock)
        MyBase.FillObject(oDataBlock.QueryRow(New clRowIdentifier(strID, strOwner, xtbl.YP.Table), False))
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock)
        FillObject(oRow)
    End Sub

    Public Overrides Sub SetDefaults()
    End Sub

    ''' <summary>
    ''' Only sub-rows of table Y2 become content objects; other sub-rows are ignored.
    ''' </summary>
    Public Overloads Sub FillObject(ByVal oRow As clRowData)
        MyBase.FillObject(oRow)
        If oRow.SubRows IsNot Nothing Then
            For Each rd In oRow.SubRows
                If rd.TableID = "Y2" Then SetContentRow(rd)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Example with a page VersionNo of 3: a row with -2 becomes Draft, 3 becomes Current, and 1
    ''' goes to History. If several rows qualify for Draft or Current, the last one read wins.
    ''' </summary>
    Private Sub SetContentRow(rd As clRowData)
        Dim wc As New clWikiContent(DataBlock, rd)
        If wc.VersionNo < 0 Then
            Draft = wc
        ElseIf wc.VersionNo = VersionNo Then
            Current = wc
        Else
            History.Add(wc)
        End If
    End Sub

    ''' <summary>
    ''' Reads every Y2 row joined to this page's Identifier and sorts each one via SetContentRow.
    ''' History is appended to, not cleared, so rows already loaded are added again.
    ''' </summary>
    Public Sub FillContent(oDataBlock As clDataBlock)
        Dim q As New clSQLQueryNew(enSqlFlags.None)
        q.From.Table = xtbl.YC.Table
        q.Where.AddJoinPart(Identifier, xtbl.YC.Table)
        Using dbr = oDataBlock.DataEngine.GetDataReaderFromQuery(q, True, Nothing, True, True, 60)
            While dbr.Read
                SetContentRow(New clRowData(dbr))
            End While
        End Using
    End Sub


    #End Region

    #Region "Properties "
    <FieldID("Y16Y0")>
    Public Property SpaceID As String

    <FieldID("Y16Y1")>
    Public Property ParentID As String

    <FieldID("Y1801")>
    Public Property VersionNo As Integer

    <FieldID("Y1800")>
    Public Property Sort As Integer?

    ''' <summary>
    ''' Zero-pads Sort to six digits and appends the first ten characters of the current title. Sort
    ''' 42 with title "Introduction" gives "000042Introducti"; without a Sort only the title prefix
    ''' remains.
    ''' </summary>
    Public ReadOnly Property SortKey As String
        Get
            Return If(Sort?.ToString("000000"), Nothing) & Left(Current?.Title, 10)
        End Get
    End Property

    <FieldID("Y1912")>
    Public Property ExtID As String

    ''' <summary>
    ''' Backed by RowACL: the getter yields Nothing while RowACL is unset, and the setter always
    ''' replaces it with a new clACL.
    ''' </summary>
    <FieldID("Y1918")>
    Public Property ACL As String
        Get
            Return RowACL?.FieldValue
        End Get
        Set
            RowACL = New clACL(Value)
        End Set
    End Property

    Public RowACL As clACL

#End Region

#Region "Methods"
    ''' <summary>
    ''' Refuses to run while database fields are XML-encoded. Otherwise it saves the page, Current,
    ''' Draft and all History in one bulk batch and returns the page key.
    ''' </summary>
    Public Overrides Function Save(oDataBlock As clDataBlock) As String
        If Settings.DBProps.XmlEncodeDatabaseFields Then
            Throw New MimevelException("only save true html/xml")
        End If
        Dim b As New clRowObjectsBulk
        b.AddSave({Me})
        b.AddSave({Current})
        b.AddSave({Draft})
        b.AddSave(History)
        b.Save(oDataBlock, Nothing, Nothing, True, Nothing)
        Return Key
    End Function

    ''' <summary>
    ''' Draft comes first, then Current, then History; either of the first two may be Nothing.
    ''' </summary>
    Friend Function GetAllContent() As IEnumerable(Of clWikiContent)
        Dim l As New List(Of clWikiContent) From {Draft, Current}
        l.AddRange(History)
        Return l
    End Function

    ''' <summary>
    ''' Writes into the existing RowACL, so RowACL must already be set. Only the page row is saved,
    ''' not its content rows.
    ''' </summary>
    Public Sub UpdatePage(oDataBlock As clDataBlock, newParentID As String, newSort As Integer?, newAcl As String)
        ParentID = newParentID
        Sort = newSort
        RowACL.FieldValue = newAcl
        MyBase.Save(oDataBlock)
    End Sub
    ''' <summary>
    ''' A Nothing argument leaves that draft field unchanged. The current user's logon ID is
    ''' appended to the comma-separated contributors once, matched case-insensitively. VersionNo
    ''' drops on every call (-1 to -2), so the draft stays negative. Draft must exist.
    ''' </summary>
    Public Sub UpdateDraft(oDataBlock As clDataBlock, content As String, title As String, tags As List(Of String), versionComment As String, editorState As Byte())
        If Not content Is Nothing Then Draft.Content = content
        If Not title Is Nothing Then Draft.Title = title
        If Not content Is Nothing Then Draft.EditorState = editorState
        If tags IsNot Nothing Then Draft.Tags = tags
        If Not versionComment Is Nothing Then Draft.VersionComment = versionComment
        If Not mdTypes.MakeText(Draft.VersionContributors).ContainsCI(SessionInfo.User.LogonUserID) Then
            If String.IsNullOrEmpty(Draft.VersionContributors) Then
                Draft.VersionContributors = SessionInfo.User.LogonUserID
            Else
                Draft.VersionContributors &= "," & SessionInfo.User.LogonUserID
            End If
        End If
        Draft.VersionNo -= 1
        Draft.Save(oDataBlock)
    End Sub

    ''' <summary>
    ''' With VersionNo 3 the page becomes 4; a VersionNo of 0 or below becomes 1. The old Current is
    ''' archived and the Draft becomes Current with its EditorState cleared. A new draft is cloned
    ''' under a fresh ID, and everything is saved again through Save.
    ''' </summary>
    Public Function PublishDraft(oDataBlock As clDataBlock) As Integer
        VersionNo = Max(0, VersionNo) + 1
        If Current IsNot Nothing Then History.Add(Current)
        Current = Draft
        Current.VersionNo = VersionNo
        Current.EditorState = Nothing
        Current.Save(oDataBlock)
        Draft = Current.CloneToDraft(oDataBlock)
        Draft.Save(oDataBlock)
        Save(oDataBlock)
        Return VersionNo
    End Function

    ''' <summary>
    ''' Loads content first so that unfilled rows are removed too. Content and attachments are
    ''' deleted in one batch and the page row in a second batch afterwards.
    ''' </summary>
    Public Overrides Sub Delete(oDatablock As clDataBlock)
        FillContent(oDatablock)
        Dim b As New clRowObjectsBulk
        If Current IsNot Nothing Then b.AddDelete({Current})
        If Draft IsNot Nothing Then b.AddDelete({Draft})
        If History IsNot Nothing AndAlso History.Count > 0 Then b.AddDelete(History)
        If Attachments IsNot Nothing AndAlso Attachments.Count > 0 Then b.AddDelete(Attachments)
        b.Save(oDatablock, Nothing, Nothing, True, Nothing)

        b = New clRowObjectsBulk
        b.AddDelete({Me})
        b.Save(oDatablock, Nothing, Nothing, True, Nothing)
    End Sub
#End Region

    Public Property Attachments As New List(Of clFile)
End Class

<TableID("Y2")>
Public Class clWikiContent
    Inherits clRowObjectsBase
    #Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub
    Public Sub New(oDataBlock As clDataBlock, strID As String, strOwner As String)
        MyBase.New(oDataBlock)
        MyBase.FillObject(oDataBlock.QueryRow(New clRowIdentifier(strID, strOwner, xtbl.YC.Table), False))
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock)
        FillObject(oRow)
    End Sub

    Public Overrides Sub SetDefaults()
    End Sub

    Public Overloads Sub FillObject(ByVal oRow As clRowData)
        MyBase.FillObject(oRow)
    End Sub

    #End Region

    #Region "Properties "
    <FieldID("Y2807")>
    Public Property EditorState As Byte()

    <FieldID("Y2802")>
    Public Property Content As String

    ''' <summary>
    ''' Turns "]] &gt;" back into "]]&gt;" and wraps the text in an html root that declares the ac
    ''' and ri prefixes, so prefixed elements can be parsed as XML. Empty content yields Nothing.
    ''' </summary>
    Public Function ContentAsXHTML() As String
        If String.IsNullOrEmpty(Content) Then Return Nothing

        Dim s As String = Content.Replace("]] >", "]]>")
        Return "<html xmlns:ac='http://xhtml.com/ac' xmlns:ri='http://xhtml.com/ri'>" & s & "</html>"
    End Function

    ''' <summary>
    ''' The new row gets an ID from the Y2 table counter and the default owner, with VersionNo -1 so
    ''' SetContentRow treats it as the draft. Content comes via GetContent so text not yet loaded is
    ''' still copied; the Tags list instance is shared, not copied.
    ''' </summary>
    Friend Function CloneToDraft(oDataBlock As clDataBlock) As clWikiContent
        Dim oRI As New clRowIdentifier(xtbl.YC.Table.GetCounterValue(DataBlock), xtbl.YC.Table.GetDefaultOwner(), "Y2")
        Dim rc As New clWikiContent(oDataBlock, oRI) With {
            .PageID = PageID,
            .Content = GetContent(DataBlock),
            .Title = Title,
            .Tags = Tags,
            .VersionNo = -1,
            .EditorState = EditorState
        }
        Return rc
    End Function

    ''' <summary>
    ''' Lazily loads field Y2802 from the stored row when Content is empty and caches it in Content.
    ''' </summary>
    Public Function GetContent(oDataBlock As clDataBlock) As String
        If String.IsNullOrEmpty(Content) Then
            Dim r = oDataBlock.QueryRow(Identifier, False)
            Content = r.FieldData("Y2802", Nothing).ValueString
        End If
        Return Content
    End Function

    <FieldID("Y26Y1")>
    Public Property PageID As String

    ''' <summary>
    ''' Derived from Title only. For example, "Über uns - Team" becomes "Ueber+uns+-+Team" after
    ''' umlaut and whitespace replacement, and then "Ueber+uns-Team". The result is capped at 250
    ''' characters, and an empty Title gives an empty string.
    ''' </summary>
    <FieldID("Y2801")>
    Public Property Slug As String
        Get
            Static reMulti As New Text.RegularExpressions.Regex("\s+")
            Static reMostUnwanted As New Text.RegularExpressions.Regex("[^a-zA-Z0-9\+-_]")
            Static reMostMultiDash As New Text.RegularExpressions.Regex("-{2,}")
            Static reMultiPlus As New Text.RegularExpressions.Regex("\+{2,}")

            If String.IsNullOrEmpty(Title) Then Return String.Empty
            Dim n As String = Title.Trim

            n = n.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue").Replace("ß", "ss")
            n = n.Replace("Ä", "Ae").Replace("Ö", "Oe").Replace("Ü", "Ue")
            n = reMulti.Replace(n, "+")
            n = reMostUnwanted.Replace(n, "")
            n = reMostMultiDash.Replace(n, "-")
            n = reMultiPlus.Replace(n, "+")
            ' collapse a dash between spaces: x+-+x -> x-x
            n = n.Replace("+-+", "-")
            ' trim dash from start/end: -xx- -> xx
            n = n.Trim("-"c)
            Return Left(n, 250)
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property Tags As New List(Of String)

    ''' <summary>
    ''' Stored form of Tags. Reading joins them with commas and returns Nothing for an empty list.
    ''' Writing splits on commas, drops empty entries and always creates a new list.
    ''' </summary>
    <FieldID("Y2803")>
    Public Property TagString As String
        Get
            If Tags IsNot Nothing AndAlso Tags.Count > 0 Then
                Return String.Join(",", Tags)
            Else
                Return Nothing
            End If

        End Get
        Set(value As String)
            Tags = New List(Of String)
            If Not String.IsNullOrEmpty(value) Then
                Tags.AddRange(value.Split(","c, StringSplitOptions.RemoveEmptyEntries))
            End If
        End Set
    End Property

    <FieldID("Y2800")>
    Public Property Title As String

    <FieldID("Y2805")>
    Public Property VersionComment As String

    ''' <summary>
    ''' Negative means draft; the page's VersionNo marks the current version; other values are
    ''' history.
    ''' </summary>
    <FieldID("Y2804")>
    Public Property VersionNo As Integer

    ''' <summary>
    ''' Comma-separated logon IDs, maintained by UpdateDraft.
    ''' </summary>
    <FieldID("Y2806")>
    Public Property VersionContributors As String

    <FieldID("Y2912")>
    Public Property ExtID As String

    <FieldID("Y2904")>
    Public Property CreatedBy As String

    <FieldID("Y2903")>
    Public Property Created As Date?

    #End Region
End Class
