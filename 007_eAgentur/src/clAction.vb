''' <summary>
''' A command of a window (menu key such as "mnuFileSave") and the elements that show it: toolbar
''' buttons, menu items and ribbon items. Clicking any element runs Intent; Enabled, Checked,
''' Visible and ToolTipText apply to all elements at once.
''' </summary>
Public Class clAction

    Public Enum enElementType
        enToolbarElement
        enMenuElement
        enRibbonElement
    End Enum

    Public ReadOnly Key As String
    Public Description As String
    ''' <summary>The action must be wired to a handler of the window.</summary>
    Public Required As Boolean
    Public Table As String
    Public TargetTab As String
    Public AutoDisableOnClick As Boolean = True
    Public Intent As Action(Of clAction)
    Public ReadOnly Elements As New List(Of clElement)

    Public Tag As Object
    Public TabName As String
    ''' <summary>Tab indexes of the data explorer that the action serves (new-record buttons).</summary>
    Public ReadOnly Indexes As New List(Of Integer)
    Public Right As clRight

    Public Event SelectionChanged(sender As clAction)
    Public Event DropDownOpening(sender As clAction)
    Public Event DropDownCheckBoxRightClick(sender As clAction)
    Public Event TextChanged(sender As clAction)

    Private mbEnabled As Boolean = True
    Private mbLocked As Boolean
    Private mbChecked As Boolean
    Private mstrToolTipText As String
    Private mstrIcon As String
    Private mnBadge As Integer
    Private mlstItems As New List(Of clRowData)
    Private moSelectedItem As clRowData

    Public Sub New(strKey As String, Optional strDescription As String = "", Optional required As Boolean = False)
        Key = strKey
        Description = strDescription
        Me.Required = required
    End Sub

#Region "Elements"
    ''' <summary>One place where the action shows.</summary>
    Public MustInherit Class clElement
        Public ReadOnly Action As clAction
        Public ReadOnly Type As String
        Public ReadOnly Text As String
        Public ReadOnly Icon As String
        Public ReadOnly IconSize As String

        Protected Sub New(oAction As clAction, strType As String, strText As String, strIcon As String, strSize As String)
            Action = oAction
            Type = strType
            Text = strText
            Icon = strIcon
            IconSize = strSize
        End Sub

        Public MustOverride Property Enabled As Boolean
        Public MustOverride Property Visible As Boolean
        Friend MustOverride Sub SetChecked(bChecked As Boolean)
        Public MustOverride Property ToolTipText As String
    End Class

    ''' <summary>Toolbar button or menu item (Windows Forms).</summary>
    Public Class clToolStripElement
        Inherits clElement
        Public ReadOnly BaseElement As ToolStripItem

        Friend Sub New(oAction As clAction, strType As String, strText As String, strIcon As String, strSize As String, oItem As ToolStripItem)
            MyBase.New(oAction, strType, strText, strIcon, strSize)
            BaseElement = oItem
        End Sub

        Public Overrides Property Enabled As Boolean
            Get
                Return BaseElement.Enabled
            End Get
            Set(value As Boolean)
                BaseElement.Enabled = value
            End Set
        End Property

        Public Overrides Property Visible As Boolean
            Get
                Return BaseElement.Available
            End Get
            Set(value As Boolean)
                BaseElement.Available = value
            End Set
        End Property

        Public Overrides Property ToolTipText As String
            Get
                Return BaseElement.ToolTipText
            End Get
            Set(value As String)
                BaseElement.ToolTipText = value
            End Set
        End Property

        Friend Overrides Sub SetChecked(bChecked As Boolean)
            If TypeOf BaseElement Is ToolStripButton Then DirectCast(BaseElement, ToolStripButton).Checked = bChecked
            If TypeOf BaseElement Is ToolStripMenuItem Then DirectCast(BaseElement, ToolStripMenuItem).Checked = bChecked
        End Sub
    End Class

    ''' <summary>Item of the (WPF) ribbon.</summary>
    Public Class clRibbonElement
        Inherits clElement
        Public ReadOnly Control As System.Windows.Controls.Control
        ''' <summary>Key of the action of the parent element (tab, group).</summary>
        Public ReadOnly ParentName As String
        Private mstrToolTipText As String

        Friend Sub New(oAction As clAction, strType As String, strText As String, strIcon As String, strSize As String, oControl As System.Windows.Controls.Control, strParentName As String)
            MyBase.New(oAction, strType, strText, strIcon, strSize)
            Control = oControl
            ParentName = strParentName
        End Sub

        Public Overrides Property Enabled As Boolean
            Get
                Return Control Is Nothing OrElse Control.IsEnabled
            End Get
            Set(value As Boolean)
                If Control IsNot Nothing Then Control.IsEnabled = value
            End Set
        End Property

        Public Overrides Property Visible As Boolean
            Get
                Return Control Is Nothing OrElse Control.Visibility = System.Windows.Visibility.Visible
            End Get
            Set(value As Boolean)
                If Control IsNot Nothing Then Control.Visibility = If(value, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
            End Set
        End Property

        Public Overrides Property ToolTipText As String
            Get
                Return mstrToolTipText
            End Get
            Set(value As String)
                mstrToolTipText = value
                If Control IsNot Nothing Then Control.ToolTip = value
            End Set
        End Property

        Friend Overrides Sub SetChecked(bChecked As Boolean)
            If TypeOf Control Is System.Windows.Controls.Primitives.ToggleButton Then DirectCast(Control, System.Windows.Controls.Primitives.ToggleButton).IsChecked = bChecked
        End Sub
    End Class

    ''' <summary>
    ''' Shows the action once more: in the toolbar or menu oBase (or in the drop-down of oParent), or
    ''' in the ribbon oBase under oParent.
    ''' </summary>
    Public Function AddElement(eType As enElementType, strText As String, strType As String, strKey As String, strIcon As String, strSize As String,
                               oBase As Object, oParent As clElement, Optional strShortcut As String = Nothing) As clElement
        Dim oElement As clElement
        If eType = enElementType.enRibbonElement Then
            ' Mono has no WPF, so there is no ribbon to show the action in.
            oElement = If(Type.GetType("Mono.Runtime") Is Nothing, AddRibbonElement(strText, strType, strKey, strIcon, strSize, oBase, oParent), Nothing)
            If oElement Is Nothing Then Return Nothing
        Else
            Dim oParentItem = TryCast(TryCast(oParent, clToolStripElement)?.BaseElement, ToolStripDropDownItem)
            Dim oItem = CreateToolStripItem(If(oParentItem Is Nothing, eType, enElementType.enMenuElement), strType, strText, strIcon, strSize)
            oItem.Name = strKey
            If IsNotEmpty(strShortcut) AndAlso TypeOf oItem Is ToolStripMenuItem Then DirectCast(oItem, ToolStripMenuItem).ShortcutKeys = ParseShortcutKeys(strShortcut)
            AddHandler oItem.Click, Sub() If Not TypeOf oItem Is ToolStripDropDownButton Then Execute()
            AddHandler oItem.TextChanged, Sub() RaiseEvent TextChanged(Me)
            If TypeOf oItem Is ToolStripDropDownItem Then AddHandler DirectCast(oItem, ToolStripDropDownItem).DropDownOpening, Sub() RaiseEvent DropDownOpening(Me)
            If TypeOf oItem Is ToolStripComboBox Then AddHandler DirectCast(oItem, ToolStripComboBox).SelectedIndexChanged, Sub() SelectFromList(DirectCast(oItem, ToolStripComboBox).SelectedIndex)
            If oParentItem IsNot Nothing Then
                oParentItem.DropDownItems.Add(oItem)
            ElseIf TypeOf oBase Is ToolStrip Then
                DirectCast(oBase, ToolStrip).Items.Add(oItem)
            ElseIf TypeOf oBase Is ToolStripDropDownItem Then
                DirectCast(oBase, ToolStripDropDownItem).DropDownItems.Add(oItem)
            End If
            oElement = New clToolStripElement(Me, strType, strText, strIcon, strSize, oItem)
        End If
        Elements.Add(oElement)
        oElement.Enabled = mbEnabled AndAlso Not mbLocked
        oElement.SetChecked(mbChecked)
        If mstrToolTipText IsNot Nothing Then oElement.ToolTipText = mstrToolTipText
        Return oElement
    End Function

    ''' <summary>The ribbon part of AddElement, apart so that Mono (no WPF) never compiles it.</summary>
    Private Function AddRibbonElement(strText As String, strType As String, strKey As String, strIcon As String, strSize As String, oBase As Object, oParent As clElement) As clElement
        Dim oRibbon = TryCast(oBase, ucRibbon)
        If oRibbon Is Nothing Then Return Nothing
        Dim oParentControl = TryCast(oParent, clRibbonElement)?.Control
        Return New clRibbonElement(Me, strType, strText, strIcon, strSize, oRibbon.AddElement(strType, oParentControl, strKey, strText, strIcon, strSize, Sub() Execute()), oParent?.Action.Key)
    End Function

    Private Shared Function CreateToolStripItem(eType As enElementType, strType As String, strText As String, strIcon As String, strSize As String) As ToolStripItem
        Dim oItem As ToolStripItem
        Select Case MakeText(strType)
            Case "Separator" : Return New ToolStripSeparator
            Case "Label" : oItem = New ToolStripLabel
            Case "ComboBox" : oItem = New ToolStripComboBox
            Case "TextBox" : oItem = New ToolStripTextBox
            Case "SplitButton" : oItem = New ToolStripSplitButton
            Case "MenuButton", "DropDownButton", "Tab", "Group" : oItem = If(eType = enElementType.enMenuElement, New ToolStripMenuItem, CType(New ToolStripDropDownButton, ToolStripItem))
            Case Else : oItem = If(eType = enElementType.enMenuElement OrElse strType = "MenuItem", New ToolStripMenuItem, CType(New ToolStripButton With {.CheckOnClick = (strType = "ToggleButton")}, ToolStripItem))
        End Select
        oItem.Text = strText
        oItem.ToolTipText = strText
        If IsNotEmpty(strIcon) Then
            Dim bLarge = MakeText(strSize) = "large"
            oItem.Image = IconStore.GetImage(strIcon, If(bLarge, 32, 16), clIconStore.enIconState.NormalIcon)
            If eType = enElementType.enToolbarElement AndAlso oItem.Image IsNot Nothing Then
                oItem.DisplayStyle = If(bLarge, ToolStripItemDisplayStyle.ImageAndText, ToolStripItemDisplayStyle.Image)
                oItem.TextImageRelation = TextImageRelation.ImageAboveText
                If bLarge Then oItem.ImageScaling = ToolStripItemImageScaling.None
            End If
        End If
        Return oItem
    End Function
#End Region

    Public ReadOnly Property MenuElement As clElement
        Get
            Return Elements.FirstOrDefault(Function(e) TypeOf e Is clToolStripElement AndAlso TypeOf DirectCast(e, clToolStripElement).BaseElement Is ToolStripMenuItem)
        End Get
    End Property

    Public ReadOnly Property RibbonElement As clElement
        Get
            Return Elements.OfType(Of clRibbonElement).FirstOrDefault()
        End Get
    End Property

    ''' <summary>Runs the action; while it runs its elements are disabled (unless AutoDisableOnClick is off).</summary>
    ''' <summary>Runs the intent whatever the state of the elements (shortcuts, context menus).</summary>
    Public Sub InvokeAction(sender As Object)
        Intent?.Invoke(Me)
    End Sub

    Public Sub Execute()
        If Intent Is Nothing OrElse Not mbEnabled OrElse mbLocked Then Return
        Dim bDisable = AutoDisableOnClick
        If bDisable Then Enabled = False
        Try
            Intent(Me)
        Catch ex As Exception
            ShowError(ex)
        Finally
            If bDisable Then Enabled = True
        End Try
    End Sub

    Public Property Enabled As Boolean
        Get
            Return mbEnabled
        End Get
        Set(value As Boolean)
            mbEnabled = value
            For Each oElement In Elements
                oElement.Enabled = value AndAlso Not mbLocked
            Next
        End Set
    End Property

    ''' <summary>Not available here (licence, configuration): shown, but it cannot be used.</summary>
    Public Property Locked As Boolean
        Get
            Return mbLocked
        End Get
        Set(value As Boolean)
            mbLocked = value
            Enabled = mbEnabled
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return Elements.Any(Function(e) e.Visible)
        End Get
        Set(value As Boolean)
            For Each oElement In Elements
                oElement.Visible = value
            Next
        End Set
    End Property

    ''' <summary>Text shown by the toolbar and menu elements.</summary>
    Public Property Text As String
        Get
            Return ToolStripItems.FirstOrDefault()?.Text
        End Get
        Set(value As String)
            For Each oItem In ToolStripItems
                oItem.Text = value
            Next
        End Set
    End Property

    ''' <summary>Icon name of the elements; setting it redraws them.</summary>
    Public Property Icon As String
        Get
            Return If(mstrIcon, Elements.FirstOrDefault()?.Icon)
        End Get
        Set(value As String)
            mstrIcon = value
            UpdateImages()
        End Set
    End Property

    ''' <summary>Count shown on the toolbar image (0: none).</summary>
    Public Property Badge As Integer
        Get
            Return mnBadge
        End Get
        Set(value As Integer)
            mnBadge = value
            UpdateImages()
        End Set
    End Property

    Private Sub UpdateImages()
        For Each oElement In Elements.OfType(Of clToolStripElement)
            If IsEmpty(Icon) Then Continue For
            Dim nSize = If(MakeText(oElement.IconSize) = "large", 32, 16)
            oElement.BaseElement.Image = If(mnBadge > 0, IconStore.GetImageWithBadgeCount(Icon, nSize, nSize \ 2, mnBadge), IconStore.GetImage(Icon, nSize))
        Next
    End Sub

    Public ReadOnly Property ToolbarElement As clToolStripElement
        Get
            Return Elements.OfType(Of clToolStripElement).FirstOrDefault(Function(e) Not TypeOf e.BaseElement Is ToolStripMenuItem)
        End Get
    End Property

    Private ReadOnly Property ToolStripItems As IEnumerable(Of ToolStripItem)
        Get
            Return Elements.OfType(Of clToolStripElement).Select(Function(e) e.BaseElement)
        End Get
    End Property

#Region "Lists (combo boxes and drop-downs)"
    ''' <summary>Fills the combo boxes and drop-downs of the action with the rows (their first column).</summary>
    Public Sub LoadWithArray(oRows As IEnumerable(Of clRowData))
        mlstItems = oRows.ToList()
        moSelectedItem = Nothing
        For Each oItem In ToolStripItems
            If TypeOf oItem Is ToolStripComboBox Then
                Dim oCombo = DirectCast(oItem, ToolStripComboBox)
                oCombo.Items.Clear()
                oCombo.Items.AddRange(mlstItems.Select(Function(r) CObj(r.Col1Text)).ToArray())
            ElseIf TypeOf oItem Is ToolStripDropDownItem Then
                Dim oDropDown = DirectCast(oItem, ToolStripDropDownItem)
                oDropDown.DropDownItems.Clear()
                For i = 0 To mlstItems.Count - 1
                    Dim nIndex = i
                    Dim oEntry As New ToolStripMenuItem(mlstItems(i).Col1Text)
                    AddHandler oEntry.Click, Sub() SelectFromList(nIndex)
                    AddHandler oEntry.MouseUp, Sub(sender, e) If e.Button = MouseButtons.Right Then moSelectedItem = mlstItems(nIndex) : RaiseEvent DropDownCheckBoxRightClick(Me)
                    oDropDown.DropDownItems.Add(oEntry)
                Next
            End If
        Next
    End Sub

    Private Sub SelectFromList(nIndex As Integer)
        If nIndex < 0 OrElse nIndex >= mlstItems.Count Then Return
        moSelectedItem = mlstItems(nIndex)
        RaiseEvent SelectionChanged(Me)
    End Sub

    Public Property SelectedItem As clRowData
        Get
            Return moSelectedItem
        End Get
        Set(value As clRowData)
            moSelectedItem = value
            For Each oCombo In ToolStripItems.OfType(Of ToolStripComboBox)
                oCombo.SelectedIndex = mlstItems.IndexOf(value)
            Next
        End Set
    End Property

    Public Function SelectedKey() As String
        Return moSelectedItem?.Key
    End Function
#End Region

    Public Property Checked As Boolean
        Get
            Return mbChecked
        End Get
        Set(value As Boolean)
            mbChecked = value
            For Each oElement In Elements
                oElement.SetChecked(value)
            Next
        End Set
    End Property

    Public Property ToolTipText As String
        Get
            Return mstrToolTipText
        End Get
        Set(value As String)
            mstrToolTipText = value
            For Each oElement In Elements
                oElement.ToolTipText = value
            Next
        End Set
    End Property

    ''' <summary>"Keys.Control, Keys.S" or "Control+S" as Keys.</summary>
    Public Shared Function ParseShortcutKeys(strShortcut As String) As Keys
        Dim eKeys As Keys = Keys.None
        For Each strPart In MakeText(strShortcut).Split({","c, "+"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim strKey = strPart.Trim
            If strKey.StartsWith("Keys.", StringComparison.OrdinalIgnoreCase) Then strKey = strKey.Substring(5)
            If strKey.Equals("Ctrl", StringComparison.OrdinalIgnoreCase) Then strKey = "Control"
            eKeys = eKeys Or CType([Enum].Parse(GetType(Keys), strKey, True), Keys)
        Next
        Return eKeys
    End Function
End Class
