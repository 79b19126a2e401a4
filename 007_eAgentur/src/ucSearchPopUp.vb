' Shows autocomplete results for a text box as a ListView dropdown. Filter takes the typed text
' left of any selection and runs the configured SQL with a suffix appended. It fills one row per
' record, tagged "entity|id|name", and groups rows by table or by a trailing field. The row past
' the per-group limit becomes a "more elements" entry, and the list then sizes itself and any
' hosting ucPopupDropdownForm. Keyboard, click and hover handlers turn these tags into
' ItemSelected and ItemSuggestion events and lazily loaded tooltips. Filter does nothing until
' SetAutoCompleteSQL has run.
Imports System.Data.Common

Public Class ucSearchPopUp
    Inherits ListView

    ''' <summary>
    ''' Raised on click, Enter or Tab. For a "more elements" entry, strSearch carries the search
    ''' text. strAdditionalHint is the fourth tag part when one exists.
    ''' </summary>
    Public Event ItemSelected(sender As ucSearchPopUp, oRi As clRowIdentifier, strSearch As String, strAdditionalHint As String)
    ''' <summary>
    ''' Raised when the selection moves to a real row, when Filter finds an exact or prefix match,
    ''' and with Nothing after a search with no hits.
    ''' </summary>
    Public Event ItemSuggestion(sender As ucSearchPopUp, strSuggestedRI As clRowIdentifier)

    ''' <summary>
    ''' When True, each row's last query field names its group and groups are created on demand.
    ''' When False, rows go into groups added beforehand, keyed by the query's third field.
    ''' </summary>
    Public Property GroupByField As Boolean = False

    Public ExecLayer As clExecLayer
    ''' <summary>
    ''' Mirrors Groups by key, so AddGroup and Filter never create the same group twice.
    ''' </summary>
    Private mGroups As New Dictionary(Of String, ListViewGroup)
    Private _AutoCompleteSQL As String
    Private Property AutoCompleteSQL As String
        Get
            Return _AutoCompleteSQL
        End Get
        Set(value As String)
            _AutoCompleteSQL = value
        End Set
    End Property
    ''' <summary>
    ''' Rows per group before the overflow row is turned into a "more elements" entry.
    ''' </summary>
    Private Property MaxHitsPerGroup As Integer = 10

    Private mstrSearchTextSuffix As String = "%"
    ''' <summary>
    ''' Shows a header-less detail view with hover selection and tooltips on. Tooltips are needed
    ''' for the lazily filled item tooltips.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        View = View.Details
        FullRowSelect = True
        HeaderStyle = ColumnHeaderStyle.None
        HideSelection = False
        HoverSelection = True
        MultiSelect = False
        UseCompatibleStateImageBehavior = False
        SmallImageList = IconStore.GetImageList
        ShowItemToolTips = True

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The image list came from IconStore in the constructor and is unhooked before base
        ' disposal.
        SmallImageList = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Public Sub AddGroup(Tbl As mdFieldmap.TableMap.Entry)
        AddGroup(Tbl.TableID, Tbl.FriendlyName)
    End Sub

    ''' <summary>
    ''' Returns the existing group for a known key instead of adding a second one. The header falls
    ''' back to the key when no friendly name is given.
    ''' </summary>
    Public Function AddGroup(strKey As String, Optional strFriendlyName As String = Nothing) As ListViewGroup
        If Not mGroups.ContainsKey(strKey) Then
            Dim oGrp As New ListViewGroup(strKey, Coalesce(strFriendlyName, strKey))
            Groups.Add(oGrp)
            mGroups.Add(strKey, oGrp)
            Return oGrp
        Else
            Return mGroups(strKey)
        End If
    End Function

    Public Sub AddColumn(strName As String, nWidth As Integer)
        Dim oCol As New ColumnHeader
        oCol.Width = nWidth
        oCol.Name = strName
        Columns.Add(oCol)
    End Sub

    ''' <summary>
    ''' Asks the query for one row more than the limit, so Filter can tell that more exist. With
    ''' nMaxHitsPerGroup = 20, " TOP 10 " becomes " TOP 21 ". Without an ORDER BY, results are
    ''' sorted by the fourth field, which is the first displayed column.
    ''' </summary>
    Public Sub SetAutoCompleteSQL(strSQL As String, nMaxHitsPerGroup As Integer, Optional strSearchTextSuffix As String = "%")
        AutoCompleteSQL = strSQL.Replace(" TOP 10 ", " TOP " & (nMaxHitsPerGroup + 1).ToString & " ")
        If Not AutoCompleteSQL.ContainsCI("order by") Then AutoCompleteSQL &= vbCrLf & "ORDER BY 4"
        MaxHitsPerGroup = nMaxHitsPerGroup
        mstrSearchTextSuffix = strSearchTextSuffix
    End Sub

    Private _TextBox As TextBox
    Public Property TextBox As TextBox
        Get
            Return _TextBox
        End Get
        Set(value As TextBox)
            _TextBox = value
        End Set
    End Property

    ''' <summary>
    ''' Returns only the part the user typed. With "Mül" typed and "ler" selected as a completion,
    ''' the result is "Mül". With no selection and the caret at the end, the whole trimmed text is
    ''' returned.
    ''' </summary>
    Public Function GetSearchedText() As String
        If TextBox Is Nothing Then
            Return ""
        ElseIf (TextBox.SelectionLength < 1) AndAlso (TextBox.SelectionStart + TextBox.SelectionLength = TextBox.Text.Length) Then
            Return TextBox.Text.Trim()
        Else
            Return TextBox.Text.Left(TextBox.SelectionStart).Trim
        End If
    End Function

    Public Sub Filter()
        If (AutoCompleteSQL Is Nothing) Then Return
        Try
            ' if an SQL is defined for autocomplete
            Static strLastSearch As String = "NOTSEARCHED"
            Static nLastItemCount As Integer = -1
            Dim strLastEntityID As String = mdFieldmap.DummyTable.TableID
            Dim strSearch As String = GetSearchedText()
            ' While the popup is shown, an unchanged search is skipped. So is a longer search that
            ' starts with the last one when that search left no items.
            If Visible AndAlso (strLastSearch = strSearch) Then Return
            If Visible AndAlso strSearch.StartsWith(strLastSearch) AndAlso nLastItemCount = 0 Then Return
            strLastSearch = strSearch
            BeginUpdate()
            Items.Clear()
            Using rdr As DbDataReader = ucSearchBox.DataReaderForSearch(AutoCompleteSQL, strSearch & mstrSearchTextSuffix, ExecLayer)
                ' Columns are created once, from the first result: one per field from index 3 on.
                ' With GroupByField, this also covers the trailing group field.
                If Columns.Count = 0 Then
                    For i As Integer = 3 To rdr.FieldCount - 1
                        AddColumn(i.ToString, 100)
                    Next
                End If
                ' The buffer is reused for every row and sized to the column count. With
                ' GroupByField, its last slot stays empty, because the group field is not copied.
                Dim arrString(Columns.Count - 1) As String
                While rdr.Read
                    Dim strID As String = MakeText(rdr.GetValue(0)).Decode
                    Dim strFriendlyName As String = rdr.GetString(1)
                    Dim strGroup As String = rdr.GetString(2)
                    ' The entity id is the part of the group field before the first "|". It also
                    ' serves as the entity for overflow and no-match entries, taken from the last
                    ' row read.
                    strLastEntityID = strGroup.Split("|"c)(0)
                    Dim strTag As String = strLastEntityID & "|" & strID & "|" & strFriendlyName
                    For i As Integer = 3 To rdr.FieldCount - IIf(GroupByField, 2, 1)
                        arrString(i - 3) = MakeText(rdr.GetValue(i)).Decode
                    Next
                    Dim lvi As New ListViewItem(arrString, If(TableMap Is Nothing, Nothing, TableMap(strLastEntityID).Icon))
                    lvi.Tag = strTag
                    ' A single space marks the tooltip as not yet loaded; the hover handler fills
                    ' it on first hover.
                    lvi.ToolTipText = " "
                    If GroupByField Then
                        ' The group field sits at index Columns.Count + 2. With six fields there
                        ' are three columns, so the group field is index 5, the last one.
                        Dim strGroupName As String = MakeText(rdr.GetValue(Me.Columns.Count + 2)).Decode
                        If Not mGroups.ContainsKey(strGroupName) Then
                            lvi.Group = AddGroup(strGroupName)
                        Else
                            lvi.Group = mGroups(strGroupName)
                        End If
                    ElseIf Groups.Count > 0 Then
                        lvi.Group = Groups(strGroup)
                    End If
                    Items.Add(lvi)
                End While
                rdr.Close()
            End Using
            Dim bNoMatch As Boolean = False
            EndUpdate()
            If (Not GroupByField) AndAlso (Groups.Count > 0) Then
                ' Each group holds at most MaxHitsPerGroup + 1 rows because of the TOP rewrite.
                ' With a limit of 10, the item at index 10 becomes the entry that searches further
                ' in that group.
                For Each oGrp As ListViewGroup In Groups
                    If oGrp.Items.Count > MaxHitsPerGroup Then
                        With oGrp.Items(MaxHitsPerGroup)
                            .SubItems.Clear()
                            .Tag = oGrp.Name & "|SEARCH|" & strSearch
                            .Text = _T("weitere Elemente vorhanden ...")
                            .ImageKey = "search"
                        End With
                    End If
                Next
            Else
                If Items.Count > MaxHitsPerGroup Then
                    Dim lviSearchEntry As ListViewItem = Items(MaxHitsPerGroup)
                    ' Groups are not always shown in Items order, so the entry lowest on screen is
                    ' chosen as the "more elements" row.
                    For Each lvi As ListViewItem In Items
                        If lvi.Position.Y > lviSearchEntry.Position.Y Then lviSearchEntry = lvi
                    Next
                    lviSearchEntry.SubItems.Clear()
                    lviSearchEntry.Tag = strLastEntityID & "|SEARCH|" & strSearch
                    lviSearchEntry.Text = _T("weitere Elemente vorhanden ...")
                    lviSearchEntry.ImageKey = "search"
                ElseIf Items.Count = 0 Then
                    Dim lviNoMatch As New ListViewItem("", If(TableMap Is Nothing, Nothing, TableMap(strLastEntityID).Icon))
                    lviNoMatch.SubItems.Clear()
                    lviNoMatch.Tag = strLastEntityID & "|NOMATCH|" & strSearch
                    lviNoMatch.Text = _T("keine Elemente gefunden ...")
                    lviNoMatch.ImageKey = "search"
                    Items.Add(lviNoMatch)
                    bNoMatch = True
                End If
            End If
            nLastItemCount = Items.Count
            Visible = Items.Count > 0
            If Items.Count = 0 Then Return
            ' Scrolling is turned off while measuring, so column and item sizes don't reserve room
            ' for a scrollbar.
            Scrollable = False
            AutoResizeColumns(System.Windows.Forms.ColumnHeaderAutoResizeStyle.ColumnContent)
            ' Adds 20 pixels of slack to the summed column widths; the popup is never narrower
            ' than the text box.
            Dim nWidth As Integer = 20
            For i As Integer = 0 To Columns.Count - 1
                nWidth += Columns(i).Width
            Next
            Width = Max(nWidth, TextBox.Width)
            EnsureVisible(0)
            Dim nTotalHeight As Integer = 0
            For Each lvi As ListViewItem In Items
                nTotalHeight = Max(nTotalHeight, lvi.Bounds.Bottom)
            Next
            Dim nHeight As Integer = 0
            ' More than 33 items get a fixed height of 500 with a scrollbar, plus 30 pixels of
            ' width for it. Otherwise the height follows the last item's bottom plus 10.
            If Items.Count > 33 Then
                nHeight = 500
                Width += 30
                Scrollable = True
            Else
                nHeight = nTotalHeight + 10
            End If
            Dim pt = Parent.PointToClient(PointToScreen(New Point(0, 0)))
            ' Inside a plain parent, the popup must fit the parent's client area less 15 pixels.
            ' Inside a popup form, it may reach the bottom of the screen's working area. Either
            ' way, the height is cut to the space left, at least 20 pixels.
            Dim nParentHeight As Integer = Parent.ClientSize.Height - 15
            If TypeOf Parent Is ucPopupDropdownForm(Of ucSearchPopUp) Then
                nParentHeight = Screen.FromControl(Parent).WorkingArea.Height - Parent.Location.Y
            End If
            If pt.Y + nHeight > nParentHeight Then
                nHeight = Math.Max(20, nParentHeight - pt.Y)
                If Scrollable = False Then
                    Width += 30
                    Scrollable = True
                End If
            End If
            Height = nHeight
            If TypeOf Parent Is ucPopupDropdownForm(Of ucSearchPopUp) Then CType(Parent, ucPopupDropdownForm(Of ucSearchPopUp)).Size = Me.Size
            If Not clTheme.IsSystemTheme Then BorderStyle = BorderStyle.FixedSingle
            BringToFront()
            If bNoMatch Then
                RaiseEvent ItemSuggestion(Me, Nothing)
            ElseIf Items.Count < 100 AndAlso Not Focused AndAlso strSearch.Length > 0 Then
                Dim nExactMatchItem As Integer = -1
                For i As Integer = 0 To Items.Count - 1
                    If Items(i).Text = strSearch Then
                        nExactMatchItem = i
                        Exit For
                    End If
                Next
                If nExactMatchItem >= 0 Then
                    Dim arrTag As String() = GetTagArrayFromItem(Items(nExactMatchItem))
                    RaiseEvent ItemSuggestion(Me, GetRIFromArrTag(arrTag))
                ElseIf Items(0).Text.StartsWith(strSearch, StringComparison.CurrentCultureIgnoreCase) Then
                    Dim arrTag As String() = GetTagArrayFromItem(Items(0))
                    RaiseEvent ItemSuggestion(Me, GetRIFromArrTag(arrTag))
                End If
            End If
        Catch ex As Exception
            LogException("ucSearchPopUp.Filter()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With several groups shown, display order differs from Items order, so the first item of the
    ''' first non-empty group is chosen. Otherwise Items(0) is used, which needs at least one item.
    ''' </summary>
    Public Sub FocusFirstItem()
        Focus()
        If ShowGroups AndAlso Groups.Count > 1 Then
            For Each oGrp As ListViewGroup In Groups
                If oGrp.Items.Count > 0 Then
                    Dim lvi = oGrp.Items.Item(0)
                    lvi.Selected = True
                    lvi.Focused = True
                    Exit For
                End If
            Next
        Else
            Items(0).Selected = True
            Items(0).Focused = True
        End If
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            ' Claiming Tab as an input key lets KeyDown treat it like Enter instead of moving
            ' focus to the next control.
            Case Keys.Tab
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Private Sub ucSearchPopUp_ItemMouseHover(sender As Object, e As ListViewItemMouseHoverEventArgs) Handles Me.ItemMouseHover
        If e.Item IsNot Nothing Then
            ' Only the single-space placeholder triggers a load. If the lookup returns no row, the
            ' placeholder stays and the load is tried again on the next hover.
            If MakeText(e.Item.ToolTipText) = " " Then
                FillItemTooltip(e.Item, TextBox)
            End If
        End If
    End Sub

    Public Sub FillItemTooltip(item As ListViewItem, textbox As TextBox)
        Try
            ' Whether tooltips are available is decided once per instance, from the first text box
            ' passed. It needs an ICustomFormControl with a "listtooltip" tag.
            Static bActive As Boolean? = Nothing
            If bActive Is Nothing Then
                bActive = (textbox IsNot Nothing) AndAlso (TypeOf textbox Is ICustomFormControl) AndAlso CType(textbox, ICustomFormControl).Extension.TagHandler.Exists("listtooltip")
            End If
            If bActive = False Then Return
            Dim strTooltipFieldName As String = CType(textbox, ICustomFormControl).Extension.TagHandler("listtooltip")
            Dim arr As String() = GetTagArrayFromItem(item)
            ' The tooltip field must start with the row's entity id. This rules out entries from
            ' other tables.
            If (arr.Length < 3) OrElse (Not strTooltipFieldName.StartsWith(arr(0))) Then Return
            Dim q As New clSQLQueryNew(enSqlFlags.None)
            q.Fields.Add(strTooltipFieldName)
            ' The query selects the tooltip field for the row whose key equals the @Search
            ' parameter, which is bound to the row id. A second condition is built from the entity
            ' id plus "999" and the friendly name.
            q.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(TableMap(arr(0)).KeyField.RealFieldName, "@Search", enClause_Operator.Clause_Equals))
            q.Where.AddSimplePart(arr(0) & "999", arr(2))
            Using rdr As DbDataReader = ucSearchBox.DataReaderForSearch(q.GetSQLEx(enSqlFlags.WithNoLock), arr(1), Nothing)
                If rdr.Read Then
                    item.ToolTipText = MakeText(rdr.GetValue(0)).Decode
                End If
            End Using
        Catch ex As Exception
            LogException("ucSearchPopUp.FillItemTooltip", ex)
        End Try
    End Sub

    Private Sub ucSearchPopUp_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Up, Keys.Down
                e.Handled = False
            ' Enter and Tab act like a click on the selected item.
            Case Keys.Tab, Keys.Enter
                ucSearchPopUp_MouseClick(sender, Nothing)
            ' Edits the text box as if it had focus. Delete behaves like Back. With "Hallo" and
            ' the caret at 3, the result is "Halo". With more than one character selected,
            ' everything from just before the selection onward is dropped.
            Case Keys.Back, Keys.Delete
                If TextBox.SelectionLength > 1 Then
                    TextBox.Text = TextBox.Text.Left(Max(0, TextBox.SelectionStart - 1))
                Else
                    TextBox.Text = TextBox.Text.Left(Max(0, TextBox.SelectionStart - 1)) & TextBox.Text.Substring(TextBox.SelectionStart)
                End If
            Case Keys.Escape
                TextBox.Focus()
                Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' Shadows only applies through a ucSearchPopUp reference. Through a Control reference, the
    ''' host form would not be hidden or shown along with the list.
    ''' </summary>
    Public Shadows Property Visible As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            If TypeOf Parent Is ucPopupDropdownForm(Of ucSearchPopUp) Then CType(Parent, ucPopupDropdownForm(Of ucSearchPopUp)).Visible = value
            MyBase.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a hosting popup form as tall as the list, when set through a ucSearchPopUp reference.
    ''' </summary>
    Public Shadows Property Height As Integer
        Get
            Return MyBase.Height
        End Get
        Set(value As Integer)
            MyBase.Height = value
            If TypeOf Parent Is ucPopupDropdownForm(Of ucSearchPopUp) Then Parent.Height = value
        End Set
    End Property

    Private Sub ucSearchPopUp_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Printable keys typed while the list has focus replace the text box's selection, so
        ' typing continues without refocusing.
        If Not Char.IsControl(e.KeyChar) Then
            TextBox.SelectedText = e.KeyChar
        End If
    End Sub

    Public Shared Function GetTagArrayFromItem(item As ListViewItem) As String()
        Dim arr As String() = MakeText(item.Tag).Split("|"c)
        ' Items whose tag has fewer than three parts yield Nothing, so handlers ignore them.
        If arr.Length < 3 Then Return Nothing
        Return arr
    End Function
    Public Function GetTagArrayFromSelectedItem() As String()
        If SelectedItems.Count = 0 Then
            Return Nothing
        Else
            Return GetTagArrayFromItem(SelectedItems(0))
        End If
    End Function

    ''' <summary>
    ''' Parts 1 and 2 are the id and friendly name, or "SEARCH"/"NOMATCH" and the search text. Part
    ''' 0 chooses the TableMap entry when a field map exists.
    ''' </summary>
    Public Function GetRIFromArrTag(arrTag As String()) As clRowIdentifier
        If arrTag Is Nothing Then
            Return Nothing
        ElseIf FieldMap Is Nothing Then
            Return New clRowIdentifier(arrTag(1), arrTag(2), CType(Nothing, String))
        Else
            Return New clRowIdentifier(arrTag(1), arrTag(2), TableMap(arrTag(0)))
        End If
    End Function

    Private Sub ucSearchPopUp_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        Try
            ' The popup hides before the event is raised, so handlers see it closed. Any exception
            ' in a handler is swallowed.
            Visible = False
            ' First we handle the clicks on a specific element within the dropdown list
            Dim arrTag As String() = GetTagArrayFromSelectedItem()
            If arrTag Is Nothing Then Return
            If arrTag(1).Equals("NOMATCH") Then Return
            RaiseEvent ItemSelected(Me, GetRIFromArrTag(arrTag), IIf(arrTag(1).Equals("SEARCH"), arrTag(2), Nothing), If(arrTag.Length = 4, arrTag(3), Nothing))
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private Sub ucSearchPopUp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
        Try
            Dim arrTag As String() = GetTagArrayFromSelectedItem()
            If arrTag Is Nothing Then Return
            If arrTag.Length = 0 Then Return
            ' "More elements" and no-match entries raise no suggestion; only real rows do.
            If arrTag(1) = "SEARCH" Then
            ElseIf arrTag(1) = "NOMATCH" Then
            Else
                RaiseEvent ItemSuggestion(Me, GetRIFromArrTag(arrTag))
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' For this message, the list takes focus and returns 1 before default handling.
        If m.Msg = &H21 Then
            Focus()
            m.Result = New IntPtr(1)
        End If
        MyBase.WndProc(m)
    End Sub

End Class
