''' <summary>
''' Builds a recursive tree of wiki pages out of pages grouped by parent ID. Each node copies the
''' key, ACL and parent ID from a clWikiPage, and the title, slug, version comment and tags from its
''' Current version. The constructor then finds the parent's title across all groups and builds
''' child nodes from the group whose key equals this page's key. Children are ordered by SortKey and
''' get Level plus one, while Childs stays Nothing for a leaf. ToString writes the subtree as
''' slash-separated paths, one per line, each parent before its children: a root "A" with child "B"
''' gives "/A", newline, "/A/B".
''' </summary>
Public Class clWikiTree

    Public Property Level As Integer
    Public Property Id As String
    Public Property Title As String
    Public Property Slug As String
    Public Property ACL As String
    Public Property ParentId As String
    Public Property ParentTitle As String
    Public Property VersionComment As String
    Public Property Tags As List(Of String)
    Public Property Childs As List(Of clWikiTree)

    Public Sub New(ByVal nLevel As Integer, ByVal value As clWikiPage, arrParents As IEnumerable(Of IGrouping(Of String, clWikiPage)))
        Level = nLevel

        Id = value.Key
        Title = value.Current.Title
        Slug = value.Current.Slug
        ACL = value.ACL
        ParentId = value.ParentID
        VersionComment = value.Current.VersionComment
        Tags = value.Current.Tags

        If Not String.IsNullOrEmpty(value.ParentID) Then
            Dim objParent As clWikiPage = arrParents.SelectMany(Function(g) g).ToList.FirstOrDefault(Function(p) p.Key = value.ParentID)

            If Not objParent Is Nothing Then
                ParentTitle = objParent.Current.Title
            End If
        End If

        Dim grpChilds As IGrouping(Of String, clWikiPage) = arrParents.Where(Function(g) g.Key = value.Key).FirstOrDefault

        If Not grpChilds Is Nothing Then
            Childs = New List(Of clWikiTree)

            For Each p As clWikiPage In grpChilds.OrderBy(Of String)(Function(l) l.SortKey)
                Childs.Add(New clWikiTree(nLevel + 1, p, arrParents))
            Next
        End If
    End Sub
    Public Function ToString(Optional ByVal strParentPath As String = "") As String
        If Not Childs Is Nothing AndAlso Childs.Count > 0 Then
            Return strParentPath & "/" & Title & vbNewLine & String.Join(vbNewLine, Childs.Select(Function(c) c.ToString(strParentPath & "/" & Title)).ToArray)
        Else
            Return strParentPath & "/" & Title
        End If
    End Function

End Class
