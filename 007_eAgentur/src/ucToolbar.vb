' Builds a data-explorer toolbar with a save button, one add-new button per distinct table found
' in the tab levels, a delete button and separators, plus optional open and extra-function
' buttons. Save, delete and add-new entries are built as clAction objects and handed to the form's
' AddSaveButton, AddDeleteButton and AddNewButton, while separators and extra buttons go straight
' into Items. All extra buttons share one click handler that re-raises AdditionalFunctionClick.
' HasAdditionalFunctions records whether the separator before the extra buttons already exists.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports eAgentur.Fapi
Imports eAgentur.mdGlobals
Imports garveLin.mdFieldmap

Public Class ucToolbar
    Inherits ucToolStrip
    Public WithEvents cmdOpen As ucNewButton
    Public WithEvents cboSelect As System.Windows.Forms.ToolStripComboBox
    Event AdditionalFunctionClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Set by the first AddAdditionalFunction call, so only that call inserts the leading
    ''' separator.
    ''' </summary>
    Public HasAdditionalFunctions As Boolean = False

    Public Sub New()

    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' Adds items in a fixed order: save, separator, add-new buttons for every tab in the form's
    ''' DataExplorer config, delete, separator. Layout stays suspended until all items are in place.
    ''' </summary>
    Public Sub AddDefaultButtons(oDE As frmDataExplorerForm)
        Dim oa As clAction
        Dim ob As clAction
        ' Tables already given a button, so a table reached from two tabs or levels gets only one
        ' add-new button.
        Dim alreadyIncluded As List(Of TableMap.Entry)
        alreadyIncluded = New List(Of TableMap.Entry)
        Me.SuspendLayout()
        oa = New clAction("mnuFileSave")
        oa.AutoDisableOnClick = False
        ' The shortcut is passed as the text "Keys.Control, Keys.S" rather than as a Keys value.
        oa.AddElement(clAction.enElementType.enToolbarElement, _T(""), "Button", "mnuFileSave", "save", Nothing, Me, Nothing, "Keys.Control, Keys.S")
        oDE.AddSaveButton(oa)
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {New ucSeparator})
        For Each oTab In oDE.DataExplorer.Config.Tabs
            For Each levels In oTab.RealLevels
                For Each level In levels
                    ' Empty slots in a level list and levels marked SuppressAddNew add no button.
                    If level Is Nothing Then Continue For
                    If level.SuppressAddNew Then Continue For
                    If alreadyIncluded.Contains(level.GetTable()) Then Continue For
                    alreadyIncluded.Add(level.GetTable())
                    AddNewFunction(level.GetTable(), oDE, level.NewRecordToolTip)
                Next
            Next
        Next
        ob = New clAction("mnuFileDeleteRecord")
        ob.AddElement(clAction.enElementType.enToolbarElement, _T(""), "Button", "mnuFileDeleteRecord", "delete", Nothing, Me, Nothing, Nothing)
        oDE.AddDeleteButton(ob)
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {New ucSeparator})
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Same sequence as the other overload but walks only the tabs passed in. With an empty array
    ''' the toolbar gets save, separator, delete and separator, and no add-new buttons.
    ''' </summary>
    Public Sub AddDefaultButtons(oDE As frmDataExplorerForm, TabsWithDefaultButtons() As ucDataExplorer.TabDefinition)
        Dim oa As clAction
        Dim ob As clAction
        Dim alreadyIncluded As List(Of TableMap.Entry)
        alreadyIncluded = New List(Of TableMap.Entry)
        Me.SuspendLayout()
        oa = New clAction("mnuFileSave")
        oa.AutoDisableOnClick = False
        oa.AddElement(clAction.enElementType.enToolbarElement, _T(""), "Button", "mnuFileSave", "save", Nothing, Me, Nothing, "Keys.Control, Keys.S")
        oDE.AddSaveButton(oa)
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {New ucSeparator})
        For Each oTab In TabsWithDefaultButtons
            For Each levels In oTab.RealLevels
                For Each level In levels
                    If level Is Nothing Then Continue For
                    If level.SuppressAddNew Then Continue For
                    If alreadyIncluded.Contains(level.GetTable()) Then Continue For
                    alreadyIncluded.Add(level.GetTable())
                    AddNewFunction(level.GetTable(), oDE, level.NewRecordToolTip)
                Next
            Next
        Next
        ob = New clAction("mnuFileDeleteRecord")
        ob.AddElement(clAction.enElementType.enToolbarElement, _T(""), "Button", "mnuFileDeleteRecord", "delete", Nothing, Me, Nothing, Nothing)
        oDE.AddDeleteButton(ob)
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {New ucSeparator})
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Translates the text with _T before building the button. The button is returned so the caller
    ''' can adjust it further.
    ''' </summary>
    Public Function AddAdditionalFunction(ByVal strIcon As String, ByVal strText As String, ByVal strName As String) As ucNewButton
        Dim newButton As ucNewButton
        If HasAdditionalFunctions = False Then
            Items.Add(New ucSeparator)
        End If
        HasAdditionalFunctions = True
        strText = _T(strText)
        newButton = New ucNewButton(strIcon, strText, strName)

        AddHandler newButton.Click, AddressOf cmdAdditional_Click
        Items.Add(newButton)
        Return newButton
    End Function
    ''' <summary>
    ''' Both cboSelect and cmdOpen are created and stored in the fields on every call. The combo is
    ''' only added to the toolbar when bWithCombo is true, but the field is still set.
    ''' </summary>
    Public Sub AddOpenFunction(bWithCombo As Boolean)
        Me.Items.Add(New ucSeparator)
        cboSelect = New System.Windows.Forms.ToolStripComboBox()
        cboSelect.Name = "cboSelect"
        cboSelect.Size = New System.Drawing.Size(121, 25)
        cmdOpen = New ucNewButton("open", "Öffnen", "btnFileOpen")
        If bWithCombo Then
            Me.Items.Add(cboSelect)
        End If
        Me.Items.Add(cmdOpen)
    End Sub

    ''' <summary>
    ''' A Nothing table is ignored. Otherwise the table's TableID becomes the key, with no icon or
    ''' tab name.
    ''' </summary>
    Public Sub AddNewFunction(oTable As mdFieldmap.TableMap.Entry, oForm As frmDataExplorerForm, strToolTip As String, Optional nIndex As Integer = -1)
        If oTable Is Nothing Then Exit Sub
        AddNewFunction(oTable.TableID, oForm, strToolTip, nIndex, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Returns Nothing without creating an action when any toolbar item's Tag text equals
    ''' strTableIDAndAlias. This stops a second call for the same key from adding another button.
    ''' </summary>
    Public Function AddNewFunction(ByVal strTableIDAndAlias As String, ByVal oForm As frmDataExplorerForm, ByVal strToolTip As String, Optional nIndex As Integer = -1, Optional strIcon As String = Nothing, Optional strTabName As String = Nothing) As clAction
        For Each i As Windows.Forms.ToolStripItem In Me.Items
            If Not i.Tag Is Nothing AndAlso i.Tag.ToString() = strTableIDAndAlias Then Return Nothing
        Next
        ' The action keeps the name "mnuFileSave" but its element kind is "AddNew". The table key,
        ' the optional icon, nIndex (default -1, added to Indexes) and the tab name are all stored
        ' before the form receives it.
        Dim oa As New clAction("mnuFileSave")
        oa.AddElement(clAction.enElementType.enToolbarElement, Nothing, "AddNew", "mnuFileSave", Nothing, Nothing, Me, Nothing, Nothing)
        oa.ToolbarElement.BaseElement.ToolTipText = _T(strToolTip)
        oa.Table = strTableIDAndAlias
        If strIcon IsNot Nothing Then oa.Icon = strIcon
        oa.Indexes.Add(nIndex)
        oa.TabName = strTabName
        oForm.AddNewButton(oa)
        Return oa
    End Function

    ''' <summary>
    ''' Passes the original sender on, so handlers can tell which extra button was clicked, for
    ''' example by its Name.
    ''' </summary>
    Private Sub cmdAdditional_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent AdditionalFunctionClick(sender, e)
    End Sub

    ''' <summary>
    ''' Image-only toolbar button of 23x22 pixels that treats magenta as transparent. It can
    ''' optionally remember a table entry.
    ''' </summary>
    Public Class ucNewButton
        Inherits ToolStripButton
        Private mTable As mdFieldmap.TableMap.Entry = Nothing

        Public Sub New()
            Me.DisplayStyle = ToolStripItemDisplayStyle.Image
            Me.Size = New System.Drawing.Size(23, 22)
            Me.ImageTransparentColor = Color.Magenta
        End Sub

        ''' <summary>
        ''' oTable must not be Nothing because FriendlyName is read. For FriendlyName "Kunde", Text
        ''' becomes "Neu Kunde" and Name becomes "btnFileNewKunde", and the icon uses the NewIcon
        ''' state.
        ''' </summary>
        Public Sub SetTable(oTable As mdFieldmap.TableMap.Entry)
            mTable = oTable
            Me.Image = mdGlobals.IconStore.GetImageSmall(oTable, clIconStore.enIconState.NewIcon)
            Me.Text = "Neu " & oTable.FriendlyName
            Me.Name = "btnFileNew" & oTable.FriendlyName
            Me.ToolTipText = mdGlobals._TF("{0} neu anlegen", oTable.FriendlyName)

        End Sub
        Public Sub New(strIcon As String, strName As String)
            Me.New()
            Me.Image = mdGlobals.IconStore.GetImage(strIcon, 16, clIconStore.enIconState.NormalIcon)
            ' Tag holds the icon name, and the Tag test in AddNewFunction also sees it.
            Me.Tag = strIcon
            Me.Name = strName
        End Sub
        Public Sub New(ByVal strIcon As String, ByVal strText As String, ByVal strName As String)
            Me.New()
            Me.Image = mdGlobals.IconStore.GetImage(strIcon, 16, clIconStore.enIconState.NormalIcon)
            Me.Tag = strIcon
            Me.Text = strText
            Me.Name = strName
        End Sub

        Public ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Return mTable
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Toolbar separator with a fixed size of 6x25.
    ''' </summary>
    Public Class ucSeparator
        Inherits ToolStripSeparator

        Public Sub New()
            Me.Size = New System.Drawing.Size(6, 25)
        End Sub
    End Class

End Class
