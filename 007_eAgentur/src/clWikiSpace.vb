' Represents a wiki space stored as a row of table Y0 and manages the pages that belong to it. A
' space is filled from a row by one of its constructors. LoadAllContent, usually reached lazily
' through GetIndex, then fills the private Index with pages, picks StartPage and attaches files.
' Save, GetTree, FindPage and AddToIndex use Index directly, so it must be loaded first. AddPage
' and Delete load it themselves. GetSpace caches spaces built this way and applies a read check.
' GetSpacePageHistory bypasses Index and reads the database directly to build a newest-first
' activity list.
Imports mimevel.common.Exceptions

<TableID("Y0")>
Public Class clWikiSpace
    Inherits clRowObjectsBase

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Starts with an empty Index rather than Nothing, so GetIndex will not load pages from the
    ''' database for this instance.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        Index = New List(Of clWikiPage)
    End Sub
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strKey As String)
        MyBase.New(oDataBlock)

        ' Loads the space row by key from the YS table under its default owner and copies its
        ' fields in; Index stays Nothing until GetIndex or LoadAllContent runs.
        FillObject(oDataBlock.QueryRow(New clRowIdentifier(strKey, xtbl.YS.Table.GetDefaultOwner, xtbl.YS.Table), False))
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock)

        FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock)

        FillObject(oRow)
    End Sub

    ''' <summary>
    ''' Nothing until LoadAllContent runs, except after the oDataBlock-only constructor; AddPage and
    ''' AddToIndex append to it in memory.
    ''' </summary>
    Private Property Index As List(Of clWikiPage)

    ''' <summary>
    ''' The page without a ParentID; set by LoadAllContent and replaced by AddPage when a page is
    ''' added without a parent.
    ''' </summary>
    Public Property StartPage As clWikiPage

    <FieldID("Y0800")>
    Public Property Title As String
    <FieldID("Y0801")>
    Public Property Description As String

    <FieldID("Y0903")>
    Public Property Created As Date?
    <FieldID("Y0904")>
    Public Property CreatedBy As String

    ''' <summary>
    ''' Stored as text in field Y0918 but kept parsed in RowACL; reading returns Nothing when no ACL
    ''' was ever set.
    ''' </summary>
    <FieldID("Y0918")>
    Public Property ACL As String
        Get
            Return RowACL?.FieldValue
        End Get
        Set(value As String)
            RowACL = New clACL(value)
        End Set
    End Property
    ''' <summary>
    ''' CheckRight's fallback when no page on the parent chain names the current user; when Nothing,
    ''' CheckRight denies every right.
    ''' </summary>
    Public RowACL As clACL
    Public Property Secrets As List(Of clSecretUnlocked)

    ''' <summary>
    ''' Replaces Index with this space's page rows (YP) joined to their content rows (YC), ordered
    ''' by Y1000, then sets StartPage and gives each page its attachments.
    ''' </summary>
    Public Sub LoadAllContent(oDataBlock As clDataBlock, bWithContent As Boolean, bWithDraft As Boolean, bWithHistory As Boolean)
        Dim oSQL As New clSQLQueryNew()
        oSQL.From.Table = xtbl.YP.Table
        oSQL.From.AddTable(xtbl.YC.Table, JOIN_TYPE.INNER_JOIN)

        oSQL.Where.AddJoinPart(Identifier, xtbl.YP.Table)

        ' Without content, the field list is named explicitly so that YC field Y2802 is left out;
        ' with content no fields are added here.
        If Not bWithContent Then
            oSQL.Fields.AddRange(xtbl.YP.Table.Fields)
            oSQL.Fields.AddRange((From f In xtbl.YC.Table.Fields Where f.FieldID <> "Y2802"))
        End If

        ' Both flags True adds no filter, which is what Delete uses. Draft only keeps rows with
        ' Y2804 below 0 or equal to Y1801. History only keeps Y2804 above 0. Neither keeps only
        ' rows where Y2804 equals Y1801.
        If Not bWithDraft OrElse Not bWithHistory Then
            If bWithDraft Then
                Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

                ' Created with AND logic but switched to OR, so either of its two parts lets a row
                ' through.
                oFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR

                oFilter.AddSimplePart("Y2804", 0, enClause_Operator.Clause_LessThan)
                oFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(String.Format("{0} = {1}", FieldMap.Item("Y2804").RealFieldName, FieldMap.Item("Y1801").RealFieldName)))

                oSQL.Where.Parts.Add(oFilter)
            ElseIf bWithHistory Then
                oSQL.Where.AddSimplePart("Y2804", 0, enClause_Operator.Clause_GreaterThan)
            Else
                oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(String.Format("{0} = {1}", FieldMap.Item("Y2804").RealFieldName, FieldMap.Item("Y1801").RealFieldName)))
            End If
        End If

        oSQL.Sort.Add("Y1000")

        Dim strSQL As String = oSQL.GetSQLEx(enSqlFlags.WithNoLock)

        Index = clDataEngine.GetHierarchicalRowDataList(oDataBlock, strSQL).Select(Function(rd) New clWikiPage(oDataBlock, rd)).ToList()
        ' If several pages have no parent, the first in Y1000 order wins; if none has, StartPage
        ' becomes Nothing.
        StartPage = Index.Where(Function(c) String.IsNullOrEmpty(c.ParentID)).FirstOrDefault()

        Dim oSQL2 As New clSQLQueryNew()
        oSQL2.From.Table = xtbl.FI.Table
        ' All files whose 7Q812 equals this space's Owner are read in one query, then split per
        ' page in memory by TargetID; a page with no match gets an empty list.
        oSQL2.Where.AddSimplePart("7Q812", Owner)
        Dim myAttachments As List(Of clFile) = oSQL2.GetRows(Of clFile)(oDataBlock, Function(db, rd) New clFile(db, rd))

        For Each oPage As clWikiPage In Index
            oPage.Attachments = myAttachments.Where(Function(f) f.TargetID = oPage.Key).ToList
        Next
    End Sub

    ''' <summary>
    ''' One entry of GetSpacePageHistory's result: EntryType is "space" or "page", Action is
    ''' "created" or "updated".
    ''' </summary>
    Public Class SpacePageInfo
        Public Property PageID As String
        Public Property PageTitle As String
        Public Property Actor As String
        Public Property ActionTimestamp As Date
        Public Property Action As String
        Public Property EntryType As String
    End Class

    ''' <summary>
    ''' Works from the spaceId argument, not from this object's Key, and returns at most one entry
    ''' for the space plus one per page, sorted newest first.
    ''' </summary>
    Public Function GetSpacePageHistory(dataBlock As clDataBlock, spaceId As String) As List(Of SpacePageInfo)
        Dim tmpRet As New List(Of SpacePageInfo)

        ' track which pages we've processed to avoid dups
        Dim seenPages As New HashSet(Of String)

        ' 1. Space creation row
        Dim spaceSQL As New clSQLQueryNew(xtbl.YS.Table, enSqlFlags.None)
        spaceSQL.Fields.AddRange(New String() {
        "Y0000", ' space id
        "Y0800", ' title
        "Y0904", ' createdBy
        "Y0903"  ' created timestamp
    })
        spaceSQL.Where.AddSimplePart("Y0000", spaceId)

        ' Only the first row is used, and an unknown spaceId adds no space entry; columns are read
        ' by position in the order of the field list above.
        Using dr = dataBlock.DataEngine.GetDataReaderFromQuery(spaceSQL, True, Nothing, True, True, -1)
            If dr.Read() Then
                Dim createdInfo As New SpacePageInfo
                createdInfo.PageID = dr.GetString(0)
                createdInfo.PageTitle = dr.GetString(1)
                createdInfo.Actor = dr.GetString(2)
                createdInfo.ActionTimestamp = dr.GetDateTime(3)
                createdInfo.Action = "created"
                createdInfo.EntryType = "space"
                tmpRet.Add(createdInfo)
            End If
        End Using

        ' 2. Get page IDs belonging to this space
        Dim pageIDs As New List(Of String)
        Dim pageSQL As New clSQLQueryNew(xtbl.YP.Table, enSqlFlags.None)
        pageSQL.Fields.Add("Y1000")
        pageSQL.Where.AddSimplePart("Y16Y0", spaceId)

        Using dr = dataBlock.DataEngine.GetDataReaderFromQuery(pageSQL, True, Nothing, True, True, -1)
            While dr.Read()
                Dim pid = dr.GetString(0)
                If Not String.IsNullOrEmpty(pid) Then pageIDs.Add(pid)
            End While
        End Using

        ' 3. If non pages exist in yc maybe this function is called with an outdated space Id
        If pageIDs.Count = 0 Then
            ' Returning here also keeps an empty list out of the IN clause below; the result then
            ' holds at most the space entry.
            tmpRet.Sort(Function(a, b) b.ActionTimestamp.CompareTo(a.ActionTimestamp))
            Return tmpRet
        End If

        Dim hisotorySQL As New clSQLQueryNew(xtbl.YC.Table, enSqlFlags.None)
        hisotorySQL.Fields.Add("Y26Y1")
        hisotorySQL.Fields.Add("Y2800")
        hisotorySQL.Fields.Add("Y2903")
        hisotorySQL.Fields.Add("Y2904")
        hisotorySQL.Fields.Add("Y2907")
        hisotorySQL.Fields.Add("Y2908")

        hisotorySQL.Where.AddSimplePart("Y26Y1", pageIDs.ToArray(), enClause_Operator.Clause_IN)
        ' Rows with a negative Y2804 are left out of the history.
        hisotorySQL.Where.AddSimplePart("Y2804", 0, enClause_Operator.Clause_EqualorGreater)

        ' Sort by page id, then by version date and creation date
        hisotorySQL.Sort.Add("Y26Y1", True)
        ' Rows arrive grouped by page with the latest Y2907 first, so the first row read per page
        ' is the one kept and seenPages skips the rest.
        hisotorySQL.Sort.Add("Y2907", False)
        hisotorySQL.Sort.Add("Y2903", True)

        Using dr = dataBlock.DataEngine.GetDataReaderFromQuery(hisotorySQL, True, Nothing, True, True, -1)
            While dr.Read()
                Dim pageId = dr.GetString(0)
                Dim pageTitle = dr.GetString(1)
                Dim createdAt = dr.GetDateTime(2)
                Dim createdBy = dr.GetString(3)

                Dim versionDate = dr.GetDateTime(4)
                Dim versionCreatedBy = dr.GetString(5)

                If seenPages.Contains(pageId) Then Continue While

                seenPages.Add(pageId)

                Dim pageInfo As New SpacePageInfo With {
                    .PageID = pageId,
                    .PageTitle = If(String.IsNullOrEmpty(pageTitle), "(no title)", pageTitle)
                }

                ' Example: Y2903 on day 1 and Y2907 on day 5 gives "updated" by the Y2908 user at
                ' day 5; equal values give "created" by the Y2904 user.
                If versionDate > createdAt Then
                    pageInfo.Action = "updated"
                    pageInfo.Actor = versionCreatedBy
                    pageInfo.ActionTimestamp = versionDate
                Else
                    pageInfo.Action = "created"
                    pageInfo.Actor = createdBy
                    pageInfo.ActionTimestamp = createdAt
                End If
                pageInfo.EntryType = "page"

                tmpRet.Add(pageInfo)

            End While
        End Using

        ' 4. Sort all results by date and return
        tmpRet.Sort(Function(a, b) b.ActionTimestamp.CompareTo(a.ActionTimestamp))

        Return tmpRet
    End Function

    ''' <summary>
    ''' Creates a page under the given parent, or as a root when no parent ID is given, saves it,
    ''' writes and publishes its first draft, and returns it. Returns Nothing when a parent ID does
    ''' not resolve through FindPage; GetIndex runs first so Index is loaded for FindPage and
    ''' Index.Add.
    ''' </summary>
    Public Function AddPage(oDataBlock As clDataBlock, strParentPageID As String, strTitle As String, strContent As String) As clWikiPage
        GetIndex()

        Dim oParent As clWikiPage = Nothing

        If String.IsNullOrEmpty(strParentPageID) = False Then
            oParent = FindPage(oDataBlock, strParentPageID)
            If oParent Is Nothing Then Return Nothing
        End If

        ' The key comes from the YP table's counter, read through this object's DataBlock rather
        ' than the oDataBlock argument.
        Dim oRI As New clRowIdentifier(xtbl.YP.Table.GetCounterValue(DataBlock), xtbl.YP.Table.GetDefaultOwner, "Y1")

        Dim oPage As New clWikiPage(oDataBlock, oRI)
        oPage.ParentID = oParent?.Key
        oPage.SpaceID = Key
        oPage.Save(oDataBlock)

        Index.Add(oPage)
        ' A page added without a parent becomes StartPage, replacing any earlier one in memory.
        If String.IsNullOrEmpty(strParentPageID) Then
            StartPage = oPage
        End If

        Dim oRI2 As New clRowIdentifier(xtbl.YC.Table.GetCounterValue(DataBlock), xtbl.YC.Table.GetDefaultOwner, "Y2")

        oPage.Draft = New clWikiContent(oDataBlock, oRI2)
        oPage.Draft.Content = strContent
        ' The draft is saved with VersionNo -1 and the current user as its contributor before
        ' PublishDraft is called.
        oPage.Draft.VersionNo = -1
        oPage.Draft.VersionContributors = SessionInfo.User.LogonUserID
        oPage.Draft.PageID = oPage.Key
        oPage.Draft.Title = strTitle
        oPage.Draft.Save(oDataBlock)

        oPage.PublishDraft(oDataBlock)

        Return oPage
    End Function
    ''' <summary>
    ''' Saves the space, every loaded page and each page's current, draft, history and attachment
    ''' objects in one bulk save; it throws when database fields are set to be XML-encoded.
    ''' </summary>
    Public Overrides Function Save(oDatablock As clDataBlock) As String
        If Settings.DBProps.XmlEncodeDatabaseFields Then Throw New MimevelException("only save true html/xml")

        Dim oBulk As New clRowObjectsBulk()
        oBulk.AddSave(New clRowObjectsBase() {Me})

        oBulk.AddSave(Index)
        oBulk.AddSave(Index.Select(Function(c) c.Current))
        oBulk.AddSave(Index.Select(Function(c) c.Draft))

        For Each page In Index
            oBulk.AddSave(page.History)
            oBulk.AddSave(page.Attachments)
        Next

        oBulk.Save(oDatablock, Nothing, Nothing, True, Nothing)

        Return Key
    End Function

    Public Overrides Sub Delete(oDatablock As clDataBlock)
        ' Calls CheckRight with no page, so only the space's own ACL decides; either delete or
        ' admin right is enough.
        If CheckRight(Nothing, clACL.enAccess.delete) = False AndAlso CheckRight(Nothing, clACL.enAccess.admin) = False Then Throw New MimevelException("No delete or admin rights for space: " & Key)

        ' Reloads everything, including drafts and history, so that no content row is missed when
        ' deleting.
        LoadAllContent(oDatablock, False, True, True)

        Dim oBulk As New clRowObjectsBulk()

        For Each oPage In Index
            If oPage.Current IsNot Nothing Then oBulk.AddDelete(New clRowObjectsBase() {oPage.Current})
            If oPage.Draft IsNot Nothing Then oBulk.AddDelete(New clRowObjectsBase() {oPage.Draft})
            If oPage.History IsNot Nothing Then oBulk.AddDelete(oPage.History)
            If oPage.Attachments IsNot Nothing Then oBulk.AddDelete(oPage.Attachments)
        Next

        ' Content, history and attachment rows are deleted in a first bulk save; the page rows and
        ' the space row go in a second one, after the rows that belong to them.
        oBulk.Save(oDatablock, Nothing, Nothing, True, Nothing)

        oBulk = New clRowObjectsBulk()
        oBulk.AddDelete(Index)
        oBulk.AddDelete(New clRowObjectsBase() {Me})
        oBulk.Save(oDatablock, Nothing, Nothing, True, Nothing)
    End Sub

    Public Function GetTree() As clWikiTree
        ' Groups pages by ParentID so clWikiTree can look up each page's children, starting from
        ' StartPage.
        Dim group = Index.GroupBy(Function(l) l.ParentID)
        Return New clWikiTree(0, StartPage, group)
    End Function

    ''' <summary>
    ''' Matches loaded pages by key or by the current content's Slug first. Otherwise it reads YC
    ''' rows whose Y2801 equals the argument, newest Y2903 first, and returns the first page found
    ''' in Index that belongs to this space, or Nothing.
    ''' </summary>
    Public Function FindPage(dataBlock As clDataBlock, pageIdOrSlug As String) As clWikiPage
        ' First check if page is already loaded
        Dim existingPage = Index.Where(Function(p) p.Key = pageIdOrSlug OrElse p.Current.Slug = pageIdOrSlug)
        If existingPage.Any() Then Return existingPage.First()

        ' If by slug look up page ID, latest entry
        Dim sql As New clSQLQueryNew()
        sql.From.Table = xtbl.YC.Table
        sql.Fields.Add("Y26Y1")
        sql.Where.AddSimplePart("Y2801", pageIdOrSlug)
        sql.Sort.Add("Y2903", False)


        ' Single query to get page ID from slug
        Using dr = dataBlock.DataEngine.GetDataReaderFromQuery(sql, True, Nothing, True, True, -1)
            While dr.Read()
                Dim pageId As String = dr.GetString(0)
                If Not String.IsNullOrEmpty(pageId) Then
                    Dim page = Index.FirstOrDefault(Function(p) p.Key = pageId)
                    If page IsNot Nothing AndAlso page.SpaceID = Key Then
                        Return page
                    End If
                End If
            End While
        End Using

        ' No page found
        Return Nothing
    End Function


    ''' <summary>
    ''' Loads pages on the first call with drafts but without content or history, then returns them
    ''' ordered by SortKey; later calls reuse Index.
    ''' </summary>
    Public Function GetIndex() As IOrderedEnumerable(Of clWikiPage)
        If Index Is Nothing Then LoadAllContent(DataBlock, False, True, False)
        Return Index.OrderBy(Function(p) p.SortKey)
    End Function

    ''' <summary>
    ''' Appends in memory only, with no save and no duplicate check.
    ''' </summary>
    Public Sub AddToIndex(oPage As clWikiPage)
        Index.Add(oPage)
    End Sub

    ''' <summary>
    ''' Walks from the given page up through its parents in Index, and the first page whose own ACL
    ''' lists the current user decides. Example: C under B under A, with only A naming the user,
    ''' returns A's result. If none names the user, the space ACL decides; the walk also stops at a
    ''' parent missing from Index.
    ''' </summary>
    Public Function CheckRight(oItem As clWikiPage, right As clACL.enAccess) As Boolean
        If RowACL Is Nothing Then Return False
        Dim oactItem As clWikiPage = oItem
        While oactItem IsNot Nothing
            If Not String.IsNullOrEmpty(oactItem.ACL) Then
                Dim oSubACL As New clACL(oactItem.ACL)

                If oSubACL.GetContainedUsers.Contains(SessionInfo.User.LogonUserID) Then
                    Return oSubACL.CheckRight(right)
                End If
            End If

            oactItem = Index.FirstOrDefault(Function(p) p.Key = oactItem.ParentID)
        End While

        Return RowACL.CheckRight(right)
    End Function

    ''' <summary>
    ''' Reads every space row ordered by Y0000 without loading pages, so each Index stays Nothing
    ''' until GetIndex.
    ''' </summary>
    Public Shared Function ListAllSpaces(dataBlock As clDataBlock) As List(Of clWikiSpace)
        Dim oSQL As New clSQLQueryNew()
        oSQL.From.Table = xtbl.YS.Table
        oSQL.Sort.Add("Y0000")

        Return oSQL.GetRows(Of clWikiSpace)(dataBlock, Function(db, rd) New clWikiSpace(db, rd))
    End Function


    Public Shared Function GetSpace(dataBlock As clDataBlock, spaceId As String) As clWikiSpace
        ' On a cache miss the space is loaded and its index filled, so cached instances already
        ' hold their pages.
        Dim wikiSpace As clWikiSpace = dataBlock.Cache.GetCacheEntryOrCreate(Of clWikiSpace)(clCache.BuildCachePath("wiki-space", spaceId), New String() {"Y0", "Y1"}, clCache.clCacheDurations.WikiSpace,
            Function()
                Dim oSpace As New clWikiSpace(dataBlock, spaceId)
                oSpace.GetIndex()
                Return oSpace
            End Function)
        ' The read check runs on every call, cached or not: first the start page's ACL chain, then
        ' the space ACL; Nothing is returned when it fails.
        If wikiSpace.CheckRight(wikiSpace.StartPage, clACL.enAccess.read) Then Return wikiSpace
        Return Nothing
    End Function
End Class
