' Offers a multiple choice from a list and keeps two lists: mlsEntries, the offered key/text
' pairs, and mlsSelected, the chosen keys in the order they were chosen. Every change of the
' choice goes through SetSelection. It drops empty and repeated keys, rebuilds the marks in the
' flow panel through ShowSelection and raises TextChanged. When the change came from the user, it
' also raises Changed and notifies the subcategory control. The drop-down is a ToolStripDropDown
' hosting a CheckedListBox, refilled from both lists each time it opens. As an
' ICategoryFilterControl, the box links to a category control whose user changes make the
' session's data block reload this list.
Imports System.ComponentModel

''' <summary>
''' Multiple choice from a list: the chosen entries stand as marks in the box, the drop-down button
''' opens the list with a tick per entry. The value is the chosen keys joined by Separator, or, in
''' BitFieldMode, the keys added up as a bit mask. Changed is raised for changes by the user (and
''' AddItem/RemoveItem), TextChanged for every change of the value.
''' </summary>
Public Class ucMultiValueBox
    Inherits UserControl
    Implements ICategoryFilterControl

    ''' <summary>
    ''' ToString returns Text, so the CheckedListBox shows the entry's text while each item still
    ''' carries its key.
    ''' </summary>
    Private Class clEntry
        Public Key As String
        Public Text As String
        Public Hidden As Boolean
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Event Changed(sender As Object, e As EventArgs)

    ''' <summary>
    ''' No wrapping by default keeps the marks on one row; Multiline turns on wrapping together with
    ''' scrolling.
    ''' </summary>
    Protected WithEvents flowPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = New Padding(0)}
    Private WithEvents btnDropDown As New Button With {.Dock = DockStyle.Right, .Width = 18, .Text = "▾", .FlatStyle = FlatStyle.Flat, .TabStop = False}
    Private WithEvents lstEntries As New CheckedListBox With {.CheckOnClick = True, .BorderStyle = BorderStyle.None, .IntegralHeight = False}
    ''' <summary>
    ''' Hosting the list in a ToolStripDropDown lets it extend beyond the box's own bounds.
    ''' </summary>
    Private ReadOnly moDropDown As New ToolStripDropDown With {.Padding = Padding.Empty}

    Private ReadOnly mlsEntries As New List(Of clEntry)
    Private ReadOnly mlsSelected As New List(Of String)
    ''' <summary>
    ''' Guards lstEntries_ItemCheck while ShowDropDown adds items with their check state, so filling
    ''' the list is never taken for a user choice.
    ''' </summary>
    Private mbFillingList As Boolean
    Private moDataListFactory As clDataListFactory
    Private mctrCategoryControl As ICustomFormControl
    Private mctrSubCategoryControl As ICategoryFilterControl

    Public Sub New()
        btnDropDown.FlatAppearance.BorderSize = 0
        ' AutoSize is off on the host, so the size given in ShowDropDown is kept.
        moDropDown.Items.Add(New ToolStripControlHost(lstEntries) With {.Margin = Padding.Empty, .Padding = Padding.Empty, .AutoSize = False})
        Controls.Add(flowPanel)
        Controls.Add(btnDropDown)
        Size = New Size(150, 22)
    End Sub

    <DefaultValue(",")>
    Public Property Separator As String = ","
    <DefaultValue(False)>
    Public Property BitFieldMode As Boolean
    <DefaultValue(True)>
    Public Property UnselectEnabled As Boolean = True
    ''' <summary> Comma-separated keys the list does not offer; a chosen one still shows. </summary>
    Public Property HiddenTags As String
    <Browsable(False), DefaultValue(0)>
    Public Property Timestamp As Integer

    <DefaultValue(False)>
    Public Property Multiline As Boolean
        Get
            Return flowPanel.WrapContents
        End Get
        Set(value As Boolean)
            flowPanel.WrapContents = value
            flowPanel.AutoScroll = value
        End Set
    End Property

    <DefaultValue(True)>
    Public Property DropdownButtonVisible As Boolean
        Get
            Return btnDropDown.Visible
        End Get
        Set(value As Boolean)
            btnDropDown.Visible = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DroppedDown As Boolean
        Get
            Return moDropDown.Visible
        End Get
        Set(value As Boolean)
            ' Does nothing when already in the wanted state, so setting True on an open list does
            ' not refill it.
            If value = moDropDown.Visible Then Exit Property
            If value Then ShowDropDown() Else moDropDown.Close()
        End Set
    End Property

    Public Property SelectedValues As String
        Get
            ' Keys are joined in the order they were chosen, not the order of the list.
            Return String.Join(Separator, mlsSelected)
        End Get
        Set(value As String)
            ' Each character of Separator separates on its own, and blanks around keys are
            ' trimmed. With Separator ", ", the text "A, B,,C" gives A, B and C. Setting this
            ' raises TextChanged but not Changed.
            SetSelection(MakeText(value).Split(Separator.ToCharArray, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim))
        End Set
    End Property

    ''' <summary> The chosen keys, read as numbers, added up bit by bit. </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedBits As Integer
        Get
            Dim nBits As Integer = 0
            For Each strKey In mlsSelected
                ' Keys are ORed, so overlapping bits count once. Keys "1" and "4" give 5, while
                ' keys "6" and "2" give 6.
                nBits = nBits Or MakeInt(strKey)
            Next
            Return nBits
        End Get
        Set(value As Integer)
            Dim lsKeys As New List(Of String)
            ' Only bits 0 to 30 become keys; the sign bit is never read. The value 5 gives the
            ' keys "1" and "4". This counts as a change by code, not by the user.
            For nBit As Integer = 0 To 30
                If (value And (1 << nBit)) <> 0 Then lsKeys.Add(CStr(1 << nBit))
            Next
            SetSelection(lsKeys)
        End Set
    End Property

    ''' <summary> The list the data block built for this box from its tag; it is loaded at once. </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DataListFactory As clDataListFactory
        Get
            Return moDataListFactory
        End Get
        Set(value As clDataListFactory)
            moDataListFactory = value
            If value Is Nothing Then Exit Property
            Dim data = LookupList.GetList(value)
            ' Reloads when the list's Timestamp differs from the one loaded last, or when it is 0,
            ' which always counts as changed. Storing the Timestamp afterwards skips reloading the
            ' same list again.
            If data IsNot Nothing AndAlso (data.Timestamp <> Timestamp OrElse data.Timestamp = 0) Then
                LoadWithArray(data, False, value.HiddenFieldID)
                Timestamp = data.Timestamp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes the entries from a list (clGetListData, rows, a one- or two-dimensional array): the key
    ''' of a row is its Key, the text its second column. Rows whose strHideRowsFieldID reads true are
    ''' not offered. A multiple choice can always stay empty, so bEnableVoidSelection changes nothing.
    ''' </summary>
    Public Sub LoadWithArray(arrData As Object, Optional bEnableVoidSelection As Boolean = False, Optional strHideRowsFieldID As String = Nothing)
        Dim oList As clDataEngine.clGetListData = TryCast(arrData, clDataEngine.clGetListData)
        If oList Is Nothing AndAlso arrData IsNot Nothing Then
            ' The two-dimensional case is tested first, since IsArray is true for both array
            ' shapes.
            If IsArray(arrData) AndAlso CType(arrData, Array).Rank = 2 Then
                oList = New clDataEngine.clGetListData(CType(arrData, Object(,)))
            ElseIf IsArray(arrData) Then
                oList = New clDataEngine.clGetListData(CType(arrData, Object()))
            ElseIf TypeOf arrData Is IEnumerable(Of clRowData) Then
                ' Any other type, or Nothing, leaves oList empty, and the entries are then simply
                ' cleared.
                oList = New clDataEngine.clGetListData With {.Rows = CType(arrData, IEnumerable(Of clRowData)).ToList}
            End If
        End If
        ' The entries are replaced but mlsSelected is kept. A chosen key missing from the new list
        ' still shows as a mark, with the key as its text.
        mlsEntries.Clear()
        If oList IsNot Nothing Then
            For Each oRow In oList.Rows
                mlsEntries.Add(New clEntry With {
                    .Key = oRow.Key,
                    .Text = MakeText(If(oRow.RawData IsNot Nothing AndAlso oRow.RawData.Length > 1, oRow.RawData(1), oRow.Key)),
                    .Hidden = IsNotEmpty(strHideRowsFieldID) AndAlso oRow.FieldData(strHideRowsFieldID, Nothing).ValueBoolean})
            Next
        End If
        ' Redraws the marks, since their texts may now come from the new entries; no events are
        ' raised.
        ShowSelection()
    End Sub

    ''' <summary> Chooses strKey, adding it to the list first when the list lacks it. </summary>
    Public Sub AddItem(strKey As String, Optional strText As String = Nothing)
        ' A key already in the list keeps its old text. Choosing counts as a user change, so
        ' Changed is raised.
        If Not mlsEntries.Any(Function(o) o.Key = strKey) Then mlsEntries.Add(New clEntry With {.Key = strKey, .Text = Coalesce(strText, strKey)})
        If Not mlsSelected.Contains(strKey) Then SetSelection(mlsSelected.Concat({strKey}), True)
    End Sub

    Public Sub RemoveItem(strKey As String)
        ' Only unchooses the key; its entry stays in the list.
        If mlsSelected.Contains(strKey) Then SetSelection(mlsSelected.Where(Function(s) s <> strKey), True)
    End Sub

    Private Sub SetSelection(keys As IEnumerable(Of String), Optional bByUser As Boolean = False)
        ' Empty keys and repeats are dropped, keeping the first occurrence's position.
        Dim lsNew = keys.Where(Function(s) IsNotEmpty(s)).Distinct.ToList
        ' The comparison follows the order, so the same keys in a new order still count as a
        ' change and raise events.
        If lsNew.SequenceEqual(mlsSelected) Then Exit Sub
        mlsSelected.Clear()
        mlsSelected.AddRange(lsNew)
        ShowSelection()
        ' TextChanged fires on every real change, whether made by code or by the user.
        OnTextChanged(EventArgs.Empty)
        If bByUser Then
            RaiseEvent Changed(Me, EventArgs.Empty)
            ' Lets a dependent control reload its list for the new choice.
            mctrSubCategoryControl?.CategoryControl_Change(Me)
        End If
    End Sub

    Private Function TextOf(strKey As String) As String
        Dim oEntry = mlsEntries.FirstOrDefault(Function(o) o.Key = strKey)
        ' The first entry with the key wins; an unknown key shows as itself.
        Return If(oEntry Is Nothing, strKey, oEntry.Text)
    End Function

    ''' <summary> One mark per chosen key; clicking a mark takes it out when UnselectEnabled. </summary>
    Private Sub ShowSelection()
        flowPanel.SuspendLayout()
        ' ToList copies the controls first, because each Dispose removes a control from the
        ' collection being walked.
        For Each ctl As Control In flowPanel.Controls.Cast(Of Control).ToList
            ctl.Dispose()
        Next
        For Each strKey In mlsSelected
            Dim lblMark As New Label With {.AutoSize = True, .Margin = New Padding(1), .Padding = New Padding(2, 1, 2, 1),
                                           .BackColor = SystemColors.ControlLight, .Text = TextOf(strKey) & If(UnselectEnabled, " ×", ""), .Tag = strKey}
            AddHandler lblMark.Click, Sub(sender As Object, e As EventArgs)
                                          ' UnselectEnabled and Enabled are read when the mark is
                                          ' clicked, not when it was made.
                                          If UnselectEnabled AndAlso Enabled Then RemoveItem(CStr(CType(sender, Label).Tag))
                                      End Sub
            flowPanel.Controls.Add(lblMark)
        Next
        flowPanel.ResumeLayout()
    End Sub

    Private Sub btnDropDown_Click(sender As Object, e As EventArgs) Handles btnDropDown.Click
        DroppedDown = Not DroppedDown
    End Sub

    Private Sub ShowDropDown()
        ' Nothing opens before the control has a window handle.
        If Not IsHandleCreated Then Exit Sub
        ' HiddenTags is always split at commas, whatever Separator is set to.
        Dim arrHidden = MakeText(HiddenTags).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        mbFillingList = True
        lstEntries.Items.Clear()
        For Each oEntry In mlsEntries
            Dim bChecked = mlsSelected.Contains(oEntry.Key)
            ' A chosen entry is listed even when hidden, so it can still be unticked.
            If bChecked OrElse Not (oEntry.Hidden OrElse arrHidden.Contains(oEntry.Key)) Then lstEntries.Items.Add(oEntry, bChecked)
        Next
        mbFillingList = False
        ' The list is at least 120 wide, with one row per item plus 4, at least one row and at
        ' most 300. Five items of height 15 give 79.
        lstEntries.Size = New Size(Math.Max(Width, 120), Math.Min(Math.Max(lstEntries.Items.Count, 1) * lstEntries.ItemHeight + 4, 300))
        moDropDown.Items(0).Size = lstEntries.Size
        ' Opens directly below the box, at its left edge.
        moDropDown.Show(Me, New Point(0, Height))
    End Sub

    Private Sub lstEntries_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstEntries.ItemCheck
        If mbFillingList Then Exit Sub
        Dim strKey As String = CType(lstEntries.Items(e.Index), clEntry).Key
        If e.NewValue = CheckState.Checked Then
            ' ItemCheck runs before the check state changes, so the choice follows e.NewValue
            ' rather than CheckedItems.
            SetSelection(mlsSelected.Concat({strKey}), True)
        ElseIf UnselectEnabled Then
            SetSelection(mlsSelected.Where(Function(s) s <> strKey), True)
        Else
            ' Putting the old state back keeps the tick when unchoosing is not allowed.
            e.NewValue = e.CurrentValue
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' The drop-down button follows the control's Enabled state.
        btnDropDown.Enabled = Enabled
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The border is drawn only under the system theme.
        If clTheme.IsSystemTheme Then ControlPaint.DrawBorder(e.Graphics, ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid)
    End Sub

#Region "ICategoryFilterControl implementation"
    Public Property CategoryControlName As String Implements ICategoryFilterControl.CategoryControlName
    Public Property CategoryFilterFieldID As String Implements ICategoryFilterControl.CategoryFilterFieldID

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CategoryControl As ICustomFormControl Implements ICategoryFilterControl.CategoryControl
        Get
            Return mctrCategoryControl
        End Get
        Set(value As ICustomFormControl)
            mctrCategoryControl = value
            ' Registers this box as the dependant, so the category control's user changes call
            ' back CategoryControl_Change here.
            If TypeOf value Is ICategoryFilterControl Then CType(value, ICategoryFilterControl).SubCategoryControl = Me
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SubCategoryControl As ICategoryFilterControl Implements ICategoryFilterControl.SubCategoryControl
        Get
            Return mctrSubCategoryControl
        End Get
        Set(value As ICategoryFilterControl)
            mctrSubCategoryControl = value
        End Set
    End Property

    ''' <summary> The chosen keys, comma-separated, as the data block builds a category filter from them. </summary>
    Public ReadOnly Property FilterKey As String Implements ICategoryFilterControl.FilterKey
        Get
            ' Always joined with commas, independent of Separator.
            Return String.Join(",", mlsSelected)
        End Get
    End Property

    Friend Sub CategoryControl_Change(Sender As Object) Implements ICategoryFilterControl.CategoryControl_Change
        ' Only a change from the linked category control reloads the list, through the data
        ' block's FillControlList.
        If Sender Is mctrCategoryControl Then SessionInfo.DataBlock.FillControlList(Me, Nothing)
    End Sub
#End Region

End Class
