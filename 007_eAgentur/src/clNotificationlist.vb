''' <summary>
''' The notifications (table 7J) of the logged-on user and his groups, newest first, as the main
''' window's notification button lists them; unread ones give its badge.
''' </summary>
Public Class clNotificationlist
    Private mlstItems As New List(Of clNotification)

    Public ReadOnly Property Items As List(Of clNotification)
        Get
            Return mlstItems
        End Get
    End Property

    Public Sub Update(ByVal DataBlock As clDataBlock)
        If User Is Nothing Then Exit Sub
        Dim arrUsers As New List(Of String) From {User.LogonUserID}
        If User.GroupsInternal IsNot Nothing Then arrUsers.AddRange(User.GroupsInternal)
        If User.GroupsExternal IsNot Nothing Then arrUsers.AddRange(User.GroupsExternal)
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
        oSQL.From.Table = TableMap("7J")
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7J803", arrUsers.Distinct.ToArray))
        oSQL.Sort.Add("7J000", False)
        mlstItems = oSQL.GetRowDataList(DataBlock).Select(Function(rd) New clNotification(DataBlock, rd)).ToList
    End Sub

    Public Function GetBadgeCount(ByVal DataBlock As clDataBlock) As Integer
        Return mlstItems.Where(Function(n) Not n.IsRead).Count
    End Function

    ''' <summary>The notification of a row of the drop-down list, or Nothing.</summary>
    Public Function Find(ByVal oRow As clRowIdentifier) As clNotification
        If oRow Is Nothing Then Return Nothing
        Return mlstItems.FirstOrDefault(Function(n) n.Key = oRow.Key AndAlso n.Owner = oRow.Owner)
    End Function
End Class
