' Multi-column combo box that lists clRowData rows, holds the selection as a row identifier, and
' flags keys that are not in the list with an error icon and coloured text. Rows arrive through
' LoadWithArray and are kept in the shadowing Items list. The base control's own item list holds
' only the current selection until Autofit copies the full list in, on focus or on a text change,
' and sizes the dropdown columns. Selections made from code go through the two SetSelectedKey
' overloads, while typed text is resolved on Validating by ucSftCombo_Validating; both paths share
' mySelectedItem, mridOldKey, mridInvalidKey and HasError. Hidden rows, an optional void row,
' free-text unknown values, category filtering of a dependent combo, a pluggable validator, themed
' painting and subclassing of a child window all build on that same state.
Imports System.Diagnostics.CodeAnalysis
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices

<Designer(GetType(eAgentur.Design.ucSftComboDesigner))>
<ToolboxItem(True)>
Public Class ucSftCombo
    Inherits ucMultiColumnCombo
    Implements ICustomFormControlClearable
    Implements ICustomFormValidatingControl
    Implements ICategoryFilterControl
    Implements CommonProperties

    ' Button dimensions.
    Const mclSpacer = 3
    ''' <summary>
    ''' Width allowed for the dropdown's vertical scrollbar in Autofit, and the fallback drop-down
    ''' button width in HasError when visual styles cannot be measured.
    ''' </summary>
    Const mclWidthScrollbar = 19
    ''' <summary>
    ''' Upper bound on rows measured per column in Autofit, so very long lists do not make width
    ''' calculation and autocomplete collection unbounded.
    ''' </summary>
    Const mclMaxTextWidthEntries = 100000
    Const mclMinColumnWidth = 1
    ''' <summary>
    ''' Column width cap used by Autofit when there are more than two columns; with two or fewer the
    ''' cap is 2250.
    ''' </summary>
    Const mlMaxColumnWidth = 750

    ''' <summary>
    ''' Backing field of UnselectEnabled; when True a blank void row is placed first in Items and an
    ''' empty selection is allowed.
    ''' </summary>
    Private mbEnableVoidSelection As Boolean
    ''' <summary>
    ''' Backing field of ShowAllColumnsInTextbox; Clear reads it to pick ComboTextChained or
    ''' ComboText as the display member.
    ''' </summary>
    Private mbShowAllColumnsInTextbox As Boolean

    ' This information is used to detect that the user has manually changed the selection.
    Private mridOldKey As clRowIdentifier

    Private mridNotFoundKey As clRowIdentifier

    Private mnTimestamp As Integer
    Private mbCategoryColumnPresent As Boolean
    ''' <summary>
    ''' Autocomplete source recreated by Clear and filled by Autofit with the texts and keys of the
    ''' loaded rows; Autofit must run after Clear so the collection exists.
    ''' </summary>
    Private moAutoCompleteList As AutoCompleteStringCollection

    ' Makes it possible not to clear the content when filling.
    Private moVoidItem As clRowData
    ''' <summary>
    ''' Field ID whose boolean value marks a row as hidden; Autofit also keeps the matching column
    ''' invisible.
    ''' </summary>
    Private mstrHideRowsFieldID As String

    ''' <summary>
    ''' Identifier that failed to resolve; HasError puts its key into the error message, and the
    ''' typed-text validation sets it whenever the text matches no row.
    ''' </summary>
    Private mridInvalidKey As clRowIdentifier
    ''' <summary>
    ''' Hidden row currently inserted at index 0 of the base item list so that it can be shown as
    ''' the selection; the SelectedItem setter removes it again before the next selection.
    ''' </summary>
    Private mrdAddedHiddenItem As clRowData

    ''' <summary>
    ''' Control whose selection filters this combo's rows; when it changes, CategoryControl_Change
    ''' refills this list.
    ''' </summary>
    Private mctrCategoryControl As ICustomFormControl
    ''' <summary>
    ''' Dependent combo to notify after this control's selected index changes, so it can refill its
    ''' own list.
    ''' </summary>
    Private mctrSubCategoryControl As ICategoryFilterControl

    ''' <summary>
    ''' Created lazily by HasError the first time an invalid key must be shown, and disposed in
    ''' Dispose.
    ''' </summary>
    Private moErrorProvider As ErrorProvider

    ''' <summary>
    ''' Members shared with the other combo variants so callers can fill and timestamp any of them
    ''' the same way.
    ''' </summary>
    Public Interface CommonProperties
        Property Timestamp As Integer
        Property EditEntriesDelegate As Action(Of Object, EventArgs)
        Sub LoadWithArray(arrData As Object, Optional bEnableVoidSelection As Boolean = False, Optional strHideRowsFieldID As String = Nothing)
    End Interface

    ''' <summary>
    ''' Used by GetAsciiCharacter to translate a virtual key into a character for the current
    ''' keyboard state.
    ''' </summary>
    <DllImport("User32.dll", EntryPoint:="ToAscii")>
    Private Shared Function ToAscii(uVirtKey As Integer, uScanCode As Integer, lpbKeyState As Byte(), lpChar As Byte(), uFlags As Integer) As Integer
    End Function

    <DllImport("User32.dll", EntryPoint:="GetKeyboardState")>
    Private Shared Function GetKeyboardState(pbKeyState As Byte()) As Integer
    End Function

    ''' <summary>
    ''' Used by ProcessKeyMessage to queue a key message again after the autocomplete mode has been
    ''' switched.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="PostMessage", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function PostMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' GetWindowTextLength and GetWindowTextW together let GetWindowText read the native window
    ''' text straight from the handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowTextLength")>
    Private Shared Function GetWindowTextLength(hWnd As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowTextW", CharSet:=CharSet.Unicode)>
    Private Shared Function GetWindowTextW(hWnd As IntPtr, outText As System.Text.StringBuilder, nMaxChar As Integer) As Integer
    End Function

    ''' <summary>
    ''' Action invoked from the right-click menu near the drop-down button; when Nothing, no menu is
    ''' offered.
    ''' </summary>
    Public Property EditEntriesDelegate As Action(Of Object, EventArgs) Implements CommonProperties.EditEntriesDelegate

    <Browsable(False)>
    Public ReadOnly Property Changed As Boolean
        Get
            ' Compares the identifier remembered at the last selection change with the current one
            ' through clRowIdentifier's equality operator, so a re-selected equal identifier does
            ' not count as changed.
            Return mridOldKey <> SelectedId
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property Rows As Integer
        Get
            ' Reports the base control's visible dropdown row count, not the number of loaded
            ' rows; Count gives the latter.
            Return MyBase.MaxDropDownItems
        End Get
    End Property

    <DefaultValue(CType(Nothing, Object)), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedId As clRowIdentifier
        Get
            ' SelectedItem here is the shadowing property, so with void selection off and nothing
            ' chosen this reports the identifier of the first base item.
            If SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return CType(SelectedItem, clRowData).Identifier
            End If
        End Get
        Set(value As clRowIdentifier)
            ' Routed through SetSelectedKey with keepInvalidValue False, so an identifier not in
            ' the list does not keep its key for the error message.
            SetSelectedKey(value, False, False)
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedKey As String
        Get
            If SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return CType(SelectedItem, clRowData).Key
            End If
        End Get
        Set(value As String)
            ' Goes through the string overload, which may substitute DefaultValue or build an
            ' identifier from the first row's owner and table.
            SetSelectedKey(value, False)
        End Set
    End Property

#Region "ICategoryFilterControl implementation"
    Public Property CategoryControlName As String Implements ICategoryFilterControl.CategoryControlName
    Public Property CategoryFilterFieldID As String Implements ICategoryFilterControl.CategoryFilterFieldID

    Public Property CategoryControl As ICustomFormControl Implements ICategoryFilterControl.CategoryControl
        Get
            Return mctrCategoryControl
        End Get
        Set
            mctrCategoryControl = Value

            If mctrCategoryControl IsNot Nothing Then
                ' Looks up an IEAChanged ancestor of the category control through FindAncestor
                ' with a limit of 100, and stores it in mctrEAChangedForm.
                mctrEAChangedForm = FindAncestor(Of IEAChanged)(CType(mctrCategoryControl, Control), 100)
                ' Registers this combo as the category control's dependent, so the two link up
                ' from this one assignment.
                If TypeOf Value Is ICategoryFilterControl AndAlso TypeOf Me Is ICategoryFilterControl Then
                    CType(Value, ICategoryFilterControl).SubCategoryControl = Me
                End If
            Else
                mctrEAChangedForm = Nothing
            End If
        End Set
    End Property

    Private mctrEAChangedForm As IEAChanged

    Public Property SubCategoryControl As ICategoryFilterControl Implements ICategoryFilterControl.SubCategoryControl
        Get
            Return mctrSubCategoryControl
        End Get
        Set(value As ICategoryFilterControl)
            mctrSubCategoryControl = value
        End Set
    End Property

    Public ReadOnly Property FilterKey As String Implements ICategoryFilterControl.FilterKey
        Get
            ' The key that dependent combos filter on is simply the current selection's key, or
            ' Nothing when nothing is selected.
            Return SelectedKey
        End Get
    End Property
#End Region

    ' Set to true to keep the control from ever being enabled
    Private mbAlwaysDisabled As Boolean = False

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AlwaysDisabled() As Boolean
        Get
            Return mbAlwaysDisabled
        End Get
        Set(Value As Boolean)
            mbAlwaysDisabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Enables double buffering and, unless the system theme or performance mode is active, hooks
    ''' the current theme's handlers onto the control.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        DoubleBuffered = True

        If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode Then
            clTheme.Current.AddEventHandlers(Me)
        End If
    End Sub

    ''' <summary>
    ''' Selects by key string. An empty key is replaced by DefaultValue when void selection is off,
    ''' and mbInitializedWithDefaultValueWithProperty is set so the identifier overload colours the
    ''' text and OnPostFill raises a change. With AllowUnknownValue, a matching row (hidden rows
    ''' included) is selected; otherwise a dummy-table identifier is built and strKey is shown as
    ''' free text. Without it, an identifier is resolved or built and handed to the identifier
    ''' overload.
    ''' </summary>
    Friend Sub SetSelectedKey(strKey As String, keepInvalidValue As Boolean)
        If mdTools.IsEmpty(strKey) AndAlso
                IsNotEmpty(DefaultValue) AndAlso
                Not UnselectEnabled Then
            strKey = DefaultValue
            mbInitializedWithDefaultValueWithProperty = True
        End If
        Dim kId As clRowIdentifier
        If AllowUnknownValue AndAlso IsNotEmpty(strKey) Then
            kId = FindItemByText(strKey, True)
            If kId IsNot Nothing Then
                Call SetSelectedKey(kId, keepInvalidValue, False)
                Exit Sub
            End If
            ' The identifier is built from the control's current Text, while the displayed text
            ' becomes strKey two lines below.
            kId = New clRowIdentifier(Text, DummyTable().DefaultOwner(), DummyTable().TableID)
            mySelectedItem = New clRowData(kId)
            mridOldKey = kId
            ' Clearing the base index first keeps the base control from overwriting the free text
            ' set next.
            MyBase.SelectedIndex = -1
            MyBase.Text = strKey
        Else
            ' With nothing selected the key is first tried as a key or display text. Failing that,
            ' it is wrapped with the first row's owner and table: for example "A1" matching no row
            ' becomes ("A1", Items(0).Owner, Items(0).Table), which the identifier overload then
            ' treats as invalid.
            kId = SelectedId
            If kId Is Nothing Then
                If strKey IsNot Nothing Then
                    kId = FindItemByText(strKey, True)
                End If
                If kId Is Nothing AndAlso IsNotEmpty(strKey) AndAlso Items.Count > 0 Then
                    kId = New clRowIdentifier(strKey, Items(0).Owner, Items(0).Table)
                End If
            ElseIf IsNotEmpty(strKey) AndAlso Items.Count > 0 Then
                kId = New clRowIdentifier(strKey, Items(0).Owner, Items(0).Table)
            Else
                kId = Nothing
            End If
            SetSelectedKey(kId, keepInvalidValue, False)
        End If
    End Sub

    ''' <summary>
    ''' Selects by identifier and decides what happens when it is not found. The order is: visible
    ''' rows by identifier or text, then the void row, then hidden rows, then an unknown free value,
    ''' and finally the invalid case, where either the text shows the bad key or the first row is
    ''' substituted and flagged. bForce reapplies a selection even when the identifier equals the
    ''' current one.
    ''' </summary>
    Friend Sub SetSelectedKey(ridRowId As clRowIdentifier, keepInvalidValue As Boolean, bForce As Boolean)
        Dim rdOrigin As clRowData

        ' Clear invalid key info.
        mridNotFoundKey = Nothing
        ' Reset before each attempt so that a stale invalid key never survives a successful
        ' selection.
        mridInvalidKey = Nothing

        ' Remember current selection for Changed detection.
        If Not (SelectedItem Is Nothing) Then mridOldKey = CType(SelectedItem, clRowData).Identifier

        ' The error state is recomputed from scratch; only the invalid branches below set it
        ' again.
        HasError = False
        mbInitializedWithDefaultValue = False

        ' Check for ID change.
        If Not bForce AndAlso
                Not (SelectedItem Is Nothing) AndAlso
                ridRowId = mridOldKey Then
            Return
        End If

        ' Void id requested while nothing or the void item was selected: nothing to do.
        If ridRowId Is Nothing AndAlso mbEnableVoidSelection AndAlso (mridOldKey Is Nothing OrElse mridOldKey Is moVoidItem) Then
            Return
        End If

        Try
            ' An identifier with an empty key is treated like Nothing and goes to the void branch.
            If Not ridRowId Is Nothing AndAlso Not String.IsNullOrEmpty(ridRowId.Key) Then
                ' Set non-void id.
                rdOrigin = FindItem(ridRowId, False)
                If Not rdOrigin Is Nothing Then
                    SelectedItem = rdOrigin
                    ' Text picked from DefaultValue is shown in the hot-track colour to mark it as
                    ' a default rather than a user choice.
                    If mbInitializedWithDefaultValueWithProperty Then
                        ForeColor = SystemColors.HotTrack
                    End If
                    Exit Sub
                End If
            Else
                ' Set void id.
                If mbEnableVoidSelection Then
                    SelectedItem = moVoidItem
                    Exit Sub
                End If
                ' With void selection off, an empty key can still match a row whose identifier or
                ' display text fits.
                rdOrigin = FindItem(ridRowId, False)
                If Not rdOrigin Is Nothing Then
                    SelectedItem = rdOrigin
                    Exit Sub
                End If
            End If

            Dim rdExisting As clRowData

            ' Hidden items.
            If Not (mHiddenItems Is Nothing) Then
                ' Hidden rows are only searched after the visible rows fail; the SelectedItem
                ' setter then inserts the hidden row into the base list so it can be displayed.
                rdExisting = FindItem(ridRowId, True)
                If Not (rdExisting Is Nothing) Then
                    SelectedItem = rdExisting
                    Exit Sub
                End If
            End If

            ' Free-text mode stores the identifier as a new row without touching the base list, so
            ' the displayed text is left as it is.
            If AllowUnknownValue Then
                If Not (ridRowId Is Nothing) Then
                    mySelectedItem = New clRowData(ridRowId)
                Else
                    mySelectedItem = Nothing
                End If
                Exit Sub
            End If

            ' Set invalid id.
            If keepInvalidValue Then mridInvalidKey = ridRowId
            mridOldKey = Nothing
            ' Void mode deselects and shows the bad identifier as "key, owner" text; for example
            ' key "X1" with owner "ADM" displays "X1, ADM".
            If mbEnableVoidSelection Then
                ' Select void item from combo (no validation).
                SelectedIndex = -1
                MyBase.Text = CreateComboDisplayText(ridRowId)
                mySelectedItem = Nothing
                If Not IsValidIdentifier(ridRowId) Then
                    HasError = False
                Else
                    HasError = True
                End If
            Else
                ' Just display invalid value, even if not in list.
                If Items.Count = 0 Then
                    Text = Nothing
                    SelectedItem = Nothing
                    If Not IsValidIdentifier(ridRowId) Then
                        HasError = False
                    Else
                        HasError = True
                    End If
                Else
                    ' Without void selection the first row replaces the bad value. The error is
                    ' flagged unless this is the first substitution and no key was kept, and
                    ' mbInitializedWithDefaultValue makes OnPostFill announce the substituted
                    ' value.
                    SelectedItem = Items(0)
                    If Not mbFirstTime OrElse keepInvalidValue Then HasError = True
                    mbFirstTime = False
                    mbInitializedWithDefaultValue = True
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' Produces "key, owner" for display, or an empty string for Nothing or an empty key.
    ''' </summary>
    Private Function CreateComboDisplayText(ridRowId As clRowIdentifier) As String
        If ridRowId Is Nothing OrElse String.IsNullOrEmpty(ridRowId.Key) Then
            Return ""
        Else
            Return ridRowId.Key & ", " & ridRowId.Owner
        End If
    End Function

    <Browsable(False)> Public ReadOnly Property SelectedIdentifier As clRowIdentifier
        Get
            If SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(SelectedItem, clRowData).Identifier
            End If
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property SelectedRow As clRowData
        Get
            If SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(SelectedItem, clRowData)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Backing store of the shadowed SelectedItem; it can hold a row that is not in the base list,
    ''' such as a free-text or hidden row.
    ''' </summary>
    Private mySelectedItem As Object = Nothing
    <Browsable(False)>
    Private Shadows Property SelectedItem As Object
        Get
            ' With void selection off, an empty selection reads as the first base item, so callers
            ' never see Nothing while rows exist.
            If Not mbEnableVoidSelection AndAlso mySelectedItem Is Nothing AndAlso MyBase.Items.Count > 0 Then
                Return MyBase.Items(0)
            Else
                Return mySelectedItem
            End If
        End Get
        Set(value As Object)
            ' Keeps the base list and the selection in step. Once Autofit has filled the base
            ' list, only the injected hidden row is swapped in and out. Before that, the base list
            ' is reduced to just the value so that the native control can display it without
            ' loading every row.
            MyBase.BeginUpdate()

            If mbFilled Then
                If Not mrdAddedHiddenItem Is Nothing Then
                    ' The hidden row added for the previous selection is removed first, so at most
                    ' one hidden row is ever in the base list.
                    MyBase.Items.Remove(mrdAddedHiddenItem)
                    mrdAddedHiddenItem = Nothing
                End If
                If Not mHiddenItems Is Nothing AndAlso value IsNot Nothing AndAlso mHiddenItems.Contains(CType(value, clRowData)) Then
                    ' A hidden row goes to index 0 so it is visible at the top of the dropdown
                    ' while selected.
                    MyBase.Items.Insert(0, value)
                    mrdAddedHiddenItem = CType(value, clRowData)
                End If
            Else
                MyBase.Items.Clear()
                mbFilled = False
                If Not value Is Nothing Then MyBase.Items.Add(value)
            End If

            mySelectedItem = value
            MyBase.SelectedItem = value
            ' mridOldKey is taken from the value itself, so a new selection becomes the baseline
            ' for Changed.
            mridOldKey = If(value Is Nothing, Nothing, TryCast(value, clRowIdentifier))
            MyBase.EndUpdate()
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' True when nothing is selected or the selected identifier reports itself empty.
            Return SelectedIdentifier Is Nothing OrElse SelectedIdentifier.IsEmpty
        End Get
    End Property

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If AscW(e.KeyChar) >= 32 OrElse AscW(e.KeyChar) >= 22 Then
            ' Something was entered by the user.
            mbTextModifiedByUser = True
        End If
    End Sub

    ''' <summary>
    ''' Refills the list from the session data block, but only when the notifying control is this
    ''' combo's own category control; the fill is expected to apply the category filter.
    ''' </summary>
    Friend Sub CategoryControl_Change(Sender As Object) Implements ICategoryFilterControl.CategoryControl_Change
        If Sender Is mctrCategoryControl Then SessionInfo.DataBlock.FillControlList(Me, Nothing)
    End Sub

    <SuppressMessage("Microsoft.Globalization", "CA1307")>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Before the text changes while the base list holds at most one row but more rows are
            ' loaded, Autofit loads the full list so the base control can match the new text to a
            ' row.
            Dim strOrigText As String = MyBase.Text

            If strOrigText <> value Then
                If MyBase.Items.Count <= 1 Then
                    If mItems.Count > MyBase.Items.Count Then
                        Autofit()
                    End If

                End If
            End If

            MyBase.Text = value
            If strOrigText <> value Then
                ' After the base control has matched the text, its selected item becomes the
                ' stored selection, and a validation pass runs with a fresh CancelEventArgs, as if
                ' focus had left the control.
                mySelectedItem = MyBase.SelectedItem
                OnValidating(New CancelEventArgs())
            End If
        End Set
    End Property

    Public Function IsDummyEntry(rid As clRowIdentifier) As Boolean
        Return SelectedIdentifier.TableID Is DummyTable() AndAlso SelectedIdentifier.Owner Is Nothing
    End Function

    Protected Overrides Sub OnTextUpdate(e As EventArgs)
        MyBase.OnTextUpdate(e)

        ' Marks the text as typed so that validation treats it as user input rather than a list
        ' pick.
        mbTextModifiedByUser = True

    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        Dim nSaveHeight As Integer = Height
        MyBase.ScaleControl(factor, specified)
        Dim nNewHeight As Integer = Height
    End Sub

    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub

    ' Korrektur der Höhe.
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cParams As CreateParams = MyBase.CreateParams
            ' Only a requested height of exactly 29 is replaced by the form's default combo item
            ' height.
            If cParams.Height = 29 Then
                cParams.Height = ucCustomForm.GetDefaultComboBoxItemHeight
            End If
            Return cParams
        End Get
    End Property

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        ' A real index change clears any error before the base raises SelectedIndexChanged,
        ' because the handlers called from there validate again and notify the dependent combo.
        HasError = False
        Dim nIndex = SelectedIndex
        If nIndex <> -1 Then
            mySelectedItem = MyBase.Items(nIndex)
        Else
            mySelectedItem = Nothing
        End If
        MyBase.OnSelectedIndexChanged(e)
        ' Reset after the event so that text set by the selection is not treated as typed.
        mbTextModifiedByUser = False
    End Sub

    Public Overrides Property SelectedIndex As Integer
        Get
            Return MyBase.SelectedIndex
        End Get
        Set(Value As Integer)
            Dim nIndex As Integer = MyBase.SelectedIndex
            MyBase.SelectedIndex = Value
            ' The stored selection is only synced when the index actually changes, leaving
            ' free-text or hidden selections untouched on a same-index assignment.
            If nIndex <> Value Then
                mySelectedItem = MyBase.SelectedItem
            End If
        End Set
    End Property

    ' determines, wether void selection is enabled
    Public Property UnselectEnabled As Boolean
        Get
            Return mbEnableVoidSelection
        End Get
        Set(Value As Boolean)
            mbEnableVoidSelection = Value
        End Set
    End Property

    <DefaultValue(False)>
    Public Property AllowUnknownValue As Boolean = False

    <DefaultValue("")>
    Public Property DefaultValue As String = ""

    <DefaultValue(True)>
    Public Property StrikeTroughHiddenItems As Boolean = True

    <Browsable(False), DefaultValue(0)> Public Property Timestamp As Integer Implements CommonProperties.Timestamp
        Get
            Return mnTimestamp
        End Get
        Set(value As Integer)
            mnTimestamp = value
        End Set
    End Property

#Region "ucSftCombo_A"

    ' Determines if the key and the name should be shown in the combobox.
    Public Property ShowAllColumnsInTextbox() As Boolean
        Get
            Return mbShowAllColumnsInTextbox
        End Get
        Set
            mbShowAllColumnsInTextbox = Value
        End Set
    End Property

    ''' <summary>
    ''' True once Autofit has copied every row into the base item list; Clear resets it so the next
    ''' focus reloads.
    ''' </summary>
    Private mbFilled As Boolean

    Public ReadOnly Property Count As Integer
        Get
            ' Counts the full row list, including the void row but not hidden rows.
            Return Items.Count
        End Get
    End Property

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Validates Column presence.
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Private mHasError As Boolean = False

    ''' <summary>
    ''' Shows or clears the invalid-value marking. The backing field takes the requested value, but
    ''' the visible marking is only applied when the control is enabled, its Tag text contains
    ''' "set,", rows are loaded and lockSetHasError is off. A valid invalid key gets an error icon,
    ''' a message and red text; otherwise the hot-track colour marks a substituted default.
    ''' </summary>
    Friend Property HasError() As Boolean
        Get
            Return mHasError
        End Get
        Set(value As Boolean)
            mHasError = value

            If Enabled = True AndAlso
               Tag IsNot Nothing AndAlso
               Tag.ToString.Contains("set,") Then
                ' check for mandatory field...
            Else
                value = False
            End If

            If mItems Is Nothing OrElse mItems.Count = 0 Then
                value = False
            End If

            If value = True Then
                If Not lockSetHasError Then


                    ' The drop-down button width is measured once and shared by all instances: the
                    ' themed drop-down button part plus a push button part, or mclWidthScrollbar
                    ' when visual styles are unavailable or measuring fails.
                    If Not comboBoxDropDownButtonWidth.HasValue Then
                        Try
                            If VisualStyleRenderer.IsSupported Then
                                Dim vsr = New VisualStyleRenderer(VisualStyleElement.ComboBox.DropDownButton.Normal)
                                Using g = CreateGraphics()
                                    Dim sz As Size = vsr.GetPartSize(g, ThemeSizeType.True)
                                    comboBoxDropDownButtonWidth = sz.Width

                                    vsr = New VisualStyleRenderer(VisualStyleElement.Button.PushButton.Normal)
                                    comboBoxDropDownButtonWidth += vsr.GetPartSize(g, ThemeSizeType.True).Width
                                End Using
                            Else
                                comboBoxDropDownButtonWidth = mclWidthScrollbar
                            End If
                        Catch ex As Exception
                            comboBoxDropDownButtonWidth = mclWidthScrollbar
                        End Try
                    End If

                    If IsValidIdentifier(mridInvalidKey) Then
                        ' Für Unterformen kommt OnInvalidating der Stammform nicht, aber OnEndValidation zuerst, so dass moErrorProvider hier bereits Nothing ist.
                        If moErrorProvider Is Nothing Then
                            moErrorProvider = New ErrorProvider
                            ' The negative padding moves the icon inside the control, left of the
                            ' drop-down button, instead of outside its right edge.
                            moErrorProvider.SetIconPadding(Me, -(mimevel.res.Icons.warning_16.Width + comboBoxDropDownButtonWidth.Value))
                            moErrorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
                        End If

                        If Not Parent Is Nothing Then
                            ' The German message names the bad key and says it will be deleted on
                            ' save in void mode, or that it was replaced by the first valid entry
                            ' otherwise.
                            Dim strErr As String = $"{If(IsValidIdentifier(mridInvalidKey), $"Der Wert ""{mridInvalidKey.Key}""", "Ein leerer Wert")} ist nicht gültig{If(mbEnableVoidSelection, " und wird beim Speichern gelöscht", " und wurde durch den ersten gültigen Eintrag ersetzt!")}"

                            moErrorProvider.SetError(Me, strErr)
                        End If


                        ForeColor = Color.Red

                    Else
                        ForeColor = SystemColors.HotTrack
                        mbInitializedWithDefaultValue = True

                    End If
                End If

            Else
                If moErrorProvider IsNot Nothing Then
                    moErrorProvider.SetError(Me, Nothing)
                End If
                ' Color.Empty lets the control inherit its foreground colour again, undoing both
                ' the red and the hot-track marking.
                ForeColor = Color.Empty
            End If
        End Set
    End Property

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' A disabled control never shows the invalid-value marking.
        If Enabled = False AndAlso HasError Then
            HasError = False
        End If
    End Sub

    ''' <summary>
    ''' Set by ClearData for the duration of a reset so that HasError cannot show the marking while
    ''' the selection is emptied.
    ''' </summary>
    Dim lockSetHasError As Boolean = False

    Private Shared comboBoxDropDownButtonWidth As Integer?

    ''' <summary>
    ''' Subclass attached in OnCreateControl; WndProc re-arms its filter on each WM_SIZE.
    ''' </summary>
    Private editCtl As SubClassComboboxEditCtl = Nothing

    ''' <summary>
    ''' Native-window hook that rewrites one selection message for a child window of the combo.
    ''' </summary>
    Public Class SubClassComboboxEditCtl
        Inherits NativeWindow

        ' Fix a bug found in Windows 7 activating combobox
        Protected Friend mbIgnoreEmSetSel As Boolean = True

        ''' <summary>
        ''' Subclasses the given window so that its messages pass through WndProc below.
        ''' </summary>
        Public Sub New(ByVal handle As IntPtr)
            AssignHandle(handle)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            'http://support.microsoft.com/kb/303866/de
            If m.Msg = &HB1 AndAlso mbIgnoreEmSetSel Then
                If m.WParam.ToInt32 = 0 Then
                    If m.LParam.ToInt32 > UShort.MaxValue Then
                        m.LParam = Nothing
                        mbIgnoreEmSetSel = False
                    End If
                End If
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

#End Region

    ''' <summary>
    ''' Empties both item lists, the columns and the timestamp, and clears mbFilled so that the next
    ''' Autofit rebuilds everything. It also restores the value and display members and installs a
    ''' fresh autocomplete collection.
    ''' </summary>
    Public Sub Clear()
        MyBase.DataSource = Nothing
        MyBase.Items.Clear()
        Items.Clear()
        Timestamp = 0
        mbFilled = False
        Columns.Clear()
        MyBase.ValueMember = "Key"
        If ShowAllColumnsInTextbox Then
            MyBase.DisplayMember = "ComboTextChained"
        Else
            MyBase.DisplayMember = "ComboText"
        End If
        moAutoCompleteList = New AutoCompleteStringCollection
        MyBase.AutoCompleteCustomSource = moAutoCompleteList
    End Sub

    ''' <summary>
    ''' Accepts loosely typed data and converts it into clDataEngine.clGetListData: a
    ''' two-dimensional array, a one-dimensional array, a sequence of clRowData, or an existing list
    ''' object. Nothing clears the control, and any other object leaves it unchanged.
    ''' </summary>
    Public Sub LoadWithArray(arrData As Object, Optional bEnableVoidSelection As Boolean = False, Optional strHideRowsFieldID As String = Nothing) Implements CommonProperties.LoadWithArray
        If arrData Is Nothing Then
            Clear()
            Exit Sub
        End If

        If TypeOf arrData Is IEnumerable Then
            If IsArray(arrData) AndAlso CType(arrData, Array).Rank = 2 Then
                ' Each branch passes a strongly typed clGetListData, so the call binds to the
                ' typed overload rather than recursing into this one.
                LoadWithArray(New clDataEngine.clGetListData(CType(arrData, Object(,))), bEnableVoidSelection, strHideRowsFieldID)
                Exit Sub
            End If
            If IsArray(arrData) Then
                LoadWithArray(New clDataEngine.clGetListData(CType(arrData, Object())), bEnableVoidSelection, strHideRowsFieldID)
                Exit Sub
            End If
            If TypeOf arrData Is IEnumerable(Of clRowData) Then
                LoadWithArray(New clDataEngine.clGetListData(CType(arrData, IEnumerable(Of clRowData))), bEnableVoidSelection, strHideRowsFieldID)
                Exit Sub
            End If
        ElseIf TypeOf arrData Is clDataEngine.clGetListData Then
            LoadWithArray(CType(arrData, clDataEngine.clGetListData), bEnableVoidSelection, strHideRowsFieldID)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Reloads the rows and then restores the previous selection. The void row, if enabled, is
    ''' added first; rows flagged by strHideRowsFieldID go to mHiddenItems instead of Items.
    ''' Selection errors while restoring are swallowed, and the column layout is only recalculated
    ''' at once when the control has focus, otherwise on the next GotFocus.
    ''' </summary>
    Public Sub LoadWithArray(arrData As clDataEngine.clGetListData, Optional bEnableVoidSelection As Boolean = False, Optional strHideRowsFieldID As String = Nothing)
        mridInvalidKey = Nothing
        mridOldKey = Nothing
        mstrHideRowsFieldID = strHideRowsFieldID

        Try
            If arrData Is Nothing Then
                arrData = New clDataEngine.clGetListData
            End If

            ' The argument can switch void selection on but never off; UnselectEnabled is needed
            ' to turn it off.
            If bEnableVoidSelection Then
                mbEnableVoidSelection = True
            End If

            ' The selection must be read before Clear, because Clear empties the lists that
            ' SelectedId reads from.
            Dim ridSave As clRowIdentifier = SelectedId
            Clear()

            If mbEnableVoidSelection Then
                moVoidItem = New clRowData(DummyTable())
                If arrData.Rows.Count > 0 Then
                    ' The void row's data array is sized like the first real row, so
                    ' column-indexed text lookups on it stay within range.
                    Array.Resize(moVoidItem.RawData, arrData.Rows(0).RawData.Length)
                Else
                    Array.Resize(moVoidItem.RawData, 1)
                End If
                Items.Add(moVoidItem)
            End If

            If IsNotEmpty(strHideRowsFieldID) Then
                mHiddenItems = New List(Of clRowData)
                Dim lsVisibleRows As New List(Of clRowData)(arrData.Rows.Count)
                For Each row In arrData.Rows
                    If row.FieldData(strHideRowsFieldID, Nothing).ValueBoolean Then
                        mHiddenItems.Add(row)
                    Else
                        lsVisibleRows.Add(row)
                    End If
                Next
                ' An empty hidden list is stored as Nothing, which SetSelectedKey, Autofit and
                ' DrawItem test to skip hidden-row handling.
                If mHiddenItems.Count = 0 Then
                    mHiddenItems = Nothing
                End If
                Items.AddRange(lsVisibleRows)
            Else
                Items.AddRange(arrData.Rows)
            End If

            Try
                If IsValidIdentifier(mridInvalidKey) Then
                    If SelectedId <> mridInvalidKey Then
                        SetSelectedKey(mridInvalidKey, False, False)
                    End If
                ElseIf ridSave IsNot Nothing AndAlso IsNotEmpty(ridSave.Key) Then
                    mySelectedItem = Nothing
                    Dim bSaveLockEvents As Boolean = LockEvents
                    ' Events are locked while restoring, so reloading the list does not fire
                    ' change notifications for a selection that has not really changed.
                    LockEvents = True
                    Try
                        ' keepInvalidValue is True so that a saved key missing from the new data
                        ' is named in the error message.
                        SetSelectedKey(ridSave, True, False)
                    Finally
                        LockEvents = bSaveLockEvents
                    End Try
                ElseIf Not mbEnableVoidSelection AndAlso Items.Count > 0 Then
                    ' With no saved key and void selection off, the first row becomes the
                    ' selection; the previous empty identifier is kept as the invalid key, and
                    ' OnPostFill will announce the automatic choice.
                    mridInvalidKey = ridSave
                    ridSave = Items(0).Identifier
                    If SelectedId <> ridSave Then
                        SetSelectedKey(ridSave, True, False)
                        mbInitializedWithDefaultValue = True
                    End If
                End If
            Catch ex As Exception
                ' Selection errors are ignored while loading.
            End Try

            If Focused Then
                Autofit()
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Converts a virtual key and scan code into a character using the current keyboard state; a
    ''' result other than exactly one character returns Nothing, which for Char is the null
    ''' character.
    ''' </summary>
    Public Shared Function GetAsciiCharacter(uVirtKey As Integer, uScanCode As Integer) As Char
        Dim lpKeyState(255) As Byte
        GetKeyboardState(lpKeyState)
        Dim lpChar(1) As Byte
        If ToAscii(uVirtKey, uScanCode, lpKeyState, lpChar, 0) = 1 Then
            Return ChrW(lpChar(0))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Printable keys typed while the list is closed switch autocomplete to SuggestAppend and
    ''' re-post the same message, so the key is handled again under the new mode while the original
    ''' is consumed. DropDownList style is left alone. wParam 83 with Control held switches
    ''' autocomplete off and is posted to the parent instead. Opening the list also turns
    ''' autocomplete off.
    ''' </summary>
    Protected Overrides Function ProcessKeyMessage(ByRef m As Message) As Boolean
        Dim key As Keys = CType(CInt(m.WParam), Keys)

        Select Case key
            Case Keys.Back, Keys.Tab, Keys.ShiftKey, Keys.ControlKey, Keys.Menu, Keys.Escape,
                 Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down, Keys.Delete
                ' Navigation and control keys are processed by the base class.
            Case Is >= Keys.Space
                If Not DroppedDown Then
                    If AutoCompleteMode <> AutoCompleteMode.SuggestAppend Then
                        If DropDownStyle <> ComboBoxStyle.DropDownList Then
                            AutoCompleteMode = AutoCompleteMode.SuggestAppend
                            m.Result = PostMessage(Handle, m.Msg, m.WParam, m.LParam)
                            Return True
                        End If
                    ElseIf m.WParam.ToInt32 = 83 AndAlso KeyIsDown(Keys.ControlKey) Then
                        If AutoCompleteMode <> AutoCompleteMode.None Then
                            AutoCompleteMode = AutoCompleteMode.None
                        End If
                        m.Result = PostMessage(Parent.Handle, m.Msg, m.WParam, m.LParam)
                        Return True
                    End If
                ElseIf AutoCompleteMode <> AutoCompleteMode.None Then
                    AutoCompleteMode = AutoCompleteMode.None
                End If
        End Select

        Return MyBase.ProcessKeyMessage(m)
    End Function

    ''' <summary>
    ''' Empties the selection, text and default/invalid flags with lockSetHasError set, so no error
    ''' marking appears during the reset.
    ''' </summary>
    Public Sub ClearData() Implements ICustomFormControlClearable.Clear
        lockSetHasError = True
        mbInitializedWithDefaultValue = False
        mbInitializedWithDefaultValueWithProperty = False
        Me.SelectedItem = Nothing
        mridInvalidKey = Nothing
        mridOldKey = Nothing
        MyBase.SelectedIndex = -1
        MyBase.Text = Nothing
        lockSetHasError = False
    End Sub

    ''' <summary>
    ''' Lets the first substitution of a missing value by the first row go unflagged; cleared after
    ''' that substitution.
    ''' </summary>
    Private mbFirstTime As Boolean = True
    ''' <summary>
    ''' Set when a value was chosen automatically rather than by the user; OnPostFill raises a
    ''' change event for it once.
    ''' </summary>
    Private mbInitializedWithDefaultValue As Boolean = False
    ''' <summary>
    ''' Set when the string SetSelectedKey fell back to DefaultValue; it also makes the found row
    ''' show in the hot-track colour.
    ''' </summary>
    Private mbInitializedWithDefaultValueWithProperty As Boolean = False

    ''' <summary>
    ''' Called after a form fill. When a default or substitute value was selected, it raises one
    ''' change event so dependent logic sees it, then clears both flags so that repeated calls stay
    ''' silent.
    ''' </summary>
    Public Sub OnPostFill()
        If mbInitializedWithDefaultValue OrElse mbInitializedWithDefaultValueWithProperty Then
            mbInitializedWithDefaultValue = False
            mbInitializedWithDefaultValueWithProperty = False
            RaiseChangedEvent(Me)
        End If

    End Sub

#Region "ucSftCombo_B"

    Private mbTextModifiedByUser As Boolean = False ' Set to True when the user pressed keys, False when dropped down or changed or clicked into entry

    ' We need to maintain alternate validation handler assigned via the property.
    Public Event ValidateControlData(sender As Object, ByRef result As clControlValidatorResult)

    ''' <summary>
    ''' Full list of visible rows, including the void row; the base control's list only receives
    ''' these rows once Autofit runs.
    ''' </summary>
    Private mItems As New List(Of clRowData)
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    <Xml.Serialization.XmlIgnoreAttribute>
    Public Shadows Property Items As List(Of clRowData)
        Get
            Return mItems
        End Get
        Set(value As List(Of clRowData))
            mItems = value
        End Set
    End Property

    ''' <summary>
    ''' Rows flagged by the hide field. They can be selected by key but are not listed unless
    ''' selected, and are then shown struck through.
    ''' </summary>
    Private mHiddenItems As List(Of clRowData)

    ''' <summary>
    ''' Loads the base list on first use and sizes the dropdown columns. nFirstColumnIndex is the
    ''' row used to build columns, skipping the void row when it is present. Columns are only built
    ''' while none exist; each visible column is measured over the base items, capped by a width
    ''' limit and the screen space to the right, and the dropdown is widened to the total.
    ''' </summary>
    Private Sub Autofit()
        Dim nFirstColumnIndex As Integer = IIf(UnselectEnabled, 1, 0)

        Try

            If Not mbFilled Then
                ' Events are locked so that refilling the base list does not raise selection
                ' events.
                LockEvents = True
                Dim objSave = SelectedItem
                MyBase.Items.Clear()

                ' And add the hidden item at minimal new position.
                If Not (mHiddenItems Is Nothing) AndAlso mHiddenItems.Contains(CType(objSave, clRowData)) Then
                    MyBase.Items.Add(objSave)
                    mrdAddedHiddenItem = CType(objSave, clRowData)
                End If

                MyBase.Items.AddRange(Items.ToArray)
                mySelectedItem = objSave
                MyBase.SelectedItem = objSave
                MyBase.EndUpdate()
                mbFilled = True
                LockEvents = False
            End If

            If Columns.Count > 0 Then
                Exit Sub
            End If

            If Items.Count <= nFirstColumnIndex Then
                Exit Sub
            End If

            With Items(nFirstColumnIndex)

                If .RawData.Length <> .Fields.Count Then
                    Diagnostics.Trace.TraceError("mismatch between oRow.RawData.Length and oRow.Fields.Count at ucSftCombo named " & Name & " tag " & CStr(Tag))
                End If

                If .Fields.Count > Columns.Count Then
                    For nIndex As Integer = 0 To .Fields.Count - 1
                        Dim column = New ListColumn(.Fields(nIndex).FieldID)
                        ' The first field is never shown as a column, and neither is the hide-flag
                        ' field; every column starts at width 1 so that measuring can only
                        ' increase it.
                        column.Visible = nIndex > 0

                        If IsNotEmpty(mstrHideRowsFieldID) AndAlso
                           .Fields(nIndex).FieldID = mstrHideRowsFieldID Then
                            column.Visible = False
                        End If

                        column.Width = 1
                        Columns.Add(column)
                    Next
                End If
            End With

            Dim rectWorkArea As Rectangle = GetWorkArea(PointToScreen(Point.Empty))

            Dim columnWidthTotal As Integer
            ' The limit is 2250 for up to two columns, else mlMaxColumnWidth, but never more than
            ' the space from the control's screen X to the work area's right edge less 50 and 3
            ' per column. For example, a 1920-wide work area at X 0, the control at X 400 and 4
            ' columns give 1458, so the limit stays 750.
            Dim maxColumnWidth = Min(IIf(Columns.Count <= 2, 2250, mlMaxColumnWidth), rectWorkArea.X + rectWorkArea.Width - PointToScreen(Point.Empty).X - 50 - 3 * Columns.Count)

            Dim sizeNode = New SizeF(maxColumnWidth, Font.SizeInPoints)

            ' Sized for one text per row in each column except one; the list gathers every text
            ' and "text, key" pair offered for autocomplete.
            Dim lsNames As New List(Of String)(Max(Columns.Count - 1, 1) * MyBase.Items.Count)
            Dim nColumnsWide As Integer = 0

            Dim g As Graphics = CreateGraphics()
            For nColumn As Integer = 0 To Columns.Count - 1
                Dim column = Columns(nColumn)

                If column.Visible Then

                    Dim nRowCount As Integer = 0
                    For Each crd2 In MyBase.Items
                        ' Calculate column width, if we haven't already got a width for it.
                        Dim row As clRowData = CType(crd2, clRowData)
                        Dim s = row.Text(nColumn)
                        If String.IsNullOrEmpty(s) Then
                            s = ""
                        End If

                        ' Set the width to the maximum text width found so far in the column.
                        column.Width = CInt(Min(Max(column.Width, g.MeasureString(s, Font, sizeNode, Nothing).Width + 1), maxColumnWidth))

                        ' Add a list of all strings seen.

                        If s = row.Key Then
                            lsNames.Add(s)
                        Else
                            lsNames.Add(s & ", " & row.Key)
                            If nColumn = 0 Then
                                lsNames.Add(row.Key)
                            End If
                        End If

                        ' We've got enough seen to always have a choice of up to mclMaxTextWidthEntries.
                        If Inc(nRowCount, 1) > mclMaxTextWidthEntries Then
                            Exit For
                        End If

                    Next crd2

                    If column.Width >= maxColumnWidth Then
                        nColumnsWide += 1
                    End If
                    ' Columns are laid out left to right with mclSpacer between them; widths 80
                    ' and 200 give positions 0 and 83 and a total of 286.
                    column.PosX = columnWidthTotal

                    ' A column still at width 1 held no text in any row and is hidden instead of
                    ' taking space.
                    If column.Width = 1 Then
                        column.Visible = False
                    Else
                        columnWidthTotal += column.Width + mclSpacer
                    End If

                End If
            Next nColumn

            ' Reduce maxColumnWidth to accomodate as many columns as we can in the available space.
            If columnWidthTotal > rectWorkArea.X + rectWorkArea.Width - PointToScreen(Point.Empty).X - 50 Then
                maxColumnWidth -= Max(CInt((columnWidthTotal - (rectWorkArea.X + rectWorkArea.Width - PointToScreen(Point.Empty).X - 50)) / IIf(nColumnsWide = 0, Columns.Count, nColumnsWide)), 10)
                For Each column In Columns
                    If column.Visible Then
                        column.Width = Max(column.Width, maxColumnWidth)
                    End If
                Next
            End If

            moAutoCompleteList.AddRange(lsNames.ToArray())

            ' Adds scrollbar room when there are more rows than visible dropdown slots, and never
            ' makes the dropdown narrower than the control.
            MyBase.DropDownWidth = Max(columnWidthTotal + IIf(Items.Count > MyBase.MaxDropDownItems, mclWidthScrollbar, 0), Width)

        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    Private Sub ucSftCombo_DropDown(sender As Object, e As EventArgs) Handles Me.DropDown
        ' Autocomplete suggestions would overlap the open list, so they are switched off while it
        ' is open.
        AutoCompleteMode = AutoCompleteMode.None
    End Sub


    Private Sub ucSftCombo_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' Focus is when the full list and columns are built for lists that were loaded while the
        ' control was unfocused.
        If mItems IsNot Nothing AndAlso mItems.Count <> 0 Then
            Autofit()
        End If
    End Sub

    Private Sub ucSftCombo_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        ' A right click within 25 pixels of the right edge, near the drop-down button, offers a
        ' single edit-entries menu item that calls EditEntriesDelegate.
        If EditEntriesDelegate IsNot Nothing AndAlso
           e.Button = Windows.Forms.MouseButtons.Right AndAlso
           Between(e.X, Width - 25, Width) Then

            With New ContextMenuStrip
                .Items.Add(New ToolStripMenuItem("Einträge bearbeiten", Nothing, Sub(s, args) EditEntriesDelegate.Invoke(Me, EventArgs.Empty)))
                .Show(CType(sender, Control), e.Location)
            End With
        End If
    End Sub

    Private Sub ucSftCombo_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles Me.SelectionChangeCommitted
        ' A committed list pick means that the current text came from the list, not from typing.
        mbTextModifiedByUser = False
    End Sub

#End Region

    Private Sub ComboBox_Validating(sender As Object, e As CancelEventArgs) Handles Me.Validating
        ' Runs the configured validator when focus leaves.
        Validate(True)
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
        ' The dependent combo is notified before this one validates, so it refills against the new
        ' filter key.
        If mctrSubCategoryControl IsNot Nothing Then
            mctrSubCategoryControl.CategoryControl_Change(Me)
        End If
        Validate(True)
    End Sub

#Region "ucCombo_D"

    ''' <summary>
    ''' Reads the native window text into a 1024-capacity builder. When the returned length reaches
    ''' the builder's maximum capacity less one, it asks for the exact length and reads again with a
    ''' buffer of that size plus one.
    ''' </summary>
    Private Function GetWindowText() As String
        Dim sw As New System.Text.StringBuilder(1024)
        Dim len = GetWindowTextW(Handle, sw, sw.MaxCapacity)
        If len >= sw.MaxCapacity - 1 Then
            Dim wLen As Integer = GetWindowTextLength(Handle)
            sw = New System.Text.StringBuilder(wLen + 1)
            len = GetWindowTextW(Handle, sw, sw.MaxCapacity)
        End If
        sw.Length = len
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' Resolves typed text into a selection when focus leaves. The key part is the text after the
    ''' last ", ", so "Miller, MIL" yields "MIL". When nothing is selected or autocomplete is
    ''' active, the text is matched against the visible rows, and a miss is kept as an unknown
    ''' value, replaced by a list entry or flagged. Otherwise only text the user actually typed is
    ''' re-resolved.
    ''' </summary>
    Private Sub ucSftCombo_Validating(sender As Object, e As CancelEventArgs) Handles Me.Validating
        Dim strAut As String
        If GetWindowText().LastIndexOf(", ") > 0 Then
            strAut = Me.Text.Substring(Me.Text.LastIndexOf(", ") + 2)
        Else
            strAut = Me.Text
        End If


        Dim tblMap As TableMap.Entry = If(Items.Count > 0, Items(0).Table, Nothing)
        ' Identifier for a miss, with an empty owner and the first row's table, so the error
        ' message can name the typed key.
        Dim kId = New clRowIdentifier(strAut, "", tblMap)


        If SelectedId Is Nothing OrElse AutoCompleteMode = AutoCompleteMode.SuggestAppend Then
            ' Selected id hasn't been set yet, this is when the selection is selected from a dropdown.
            Dim rd As clRowData = FindItemByText(strAut, False)
            If rd Is Nothing Then
                If AllowUnknownValue Then
                    ' Free-text mode accepts the unmatched text as a dummy-table row, clears any
                    ' error and announces the change immediately.
                    kId = New clRowIdentifier(Text, DummyTable().DefaultOwner(), DummyTable().TableID)
                    mySelectedItem = New clRowData(kId)
                    MyBase.SelectedItem = New clRowData(kId)
                    mridOldKey = kId
                    SelectedIndex = -1
                    mridInvalidKey = Nothing
                    HasError = False
                    RaiseChangedEvent(Me)
                    Exit Sub
                End If
                ' selection is different from list entry
                If Not UnselectEnabled Then
                    ' no void selection available, so select anything
                    Dim iIndex As Integer = MyBase.FindStringExact(Me.Text)
                    If iIndex > -1 Then
                        SelectedIndex = iIndex
                        mbInitializedWithDefaultValue = True
                        Exit Sub
                    Else
                        If MyBase.Items.Count > 0 Then
                            SelectedIndex = 0
                        End If
                    End If
                    If Not String.IsNullOrEmpty(strAut) Then
                        If MyBase.Items.Count > 0 Then ' Sonst wird der Feldinhalt ersetzt
                            mridInvalidKey = kId
                            HasError = True
                        End If
                    End If
                Else
                    ' With void selection, unmatched text empties the selection and shows the
                    ' error instead of substituting a row.
                    mridInvalidKey = kId
                    SelectedItem = Nothing
                    HasError = True
                    Exit Sub
                End If
            Else
                ' selected item is from list
                If mridInvalidKey IsNot Nothing OrElse HasError OrElse CType(SelectedRow, clRowIdentifier) <> CType(rd, clRowIdentifier) Then
                    ' Maybe the user selected the same item only with changed case
                    ' (i.e. LAVA in combo with Vorname instead of Benutzver in primary sort column).
                    ' clRowIdentifier converts.ToInvariant() and compares values correctly, 
                    ' SelectedRow = rd or SelectedRow Is rd just compares references and behaves wrong.
                    SelectedItem = rd
                End If
                mridInvalidKey = Nothing
                HasError = False
            End If
        Else
            ' Text present with no selection is reset to an empty selection without error.
            If SelectedId Is Nothing AndAlso Not String.IsNullOrEmpty(Text) Then
                ' set invalid value
                SelectedId = Nothing
                mridInvalidKey = Nothing
                HasError = False
                Exit Sub
            End If

            ' Text not typed by the user came from the list or from code and needs no resolving.
            If Not mbTextModifiedByUser Then Exit Sub
            ' Typed-away text with void selection enabled clears the selection instead of flagging
            ' it.
            If mbTextModifiedByUser AndAlso SelectedId IsNot Nothing AndAlso String.IsNullOrEmpty(Text) AndAlso UnselectEnabled Then
                SelectedId = Nothing
                mridInvalidKey = Nothing
                HasError = False
                Exit Sub
            End If

            If AllowUnknownValue Then
                kId = New clRowIdentifier(Text, DummyTable().DefaultOwner(), DummyTable().TableID)
                mySelectedItem = New clRowData(kId)
                MyBase.SelectedItem = New clRowData(kId)
                mridOldKey = kId
                SelectedIndex = -1
                mridInvalidKey = Nothing
                HasError = False
                RaiseChangedEvent(Me)
                Exit Sub
            End If

            ' Text has been changed manually, search for it and set selection.
            Dim rd As clRowData = FindItemByText(strAut, False)
            ' The whole text is tried when the key part after ", " matched nothing.
            If rd Is Nothing AndAlso Not String.IsNullOrEmpty(Text) AndAlso strAut <> Text Then
                rd = FindItemByText(Text, False)
            End If

            If rd Is Nothing Then
                ' An empty text without void selection falls through and selects Nothing, which
                ' reads back as the first row; non-empty unmatched text or void mode is flagged
                ' instead.
                If Not String.IsNullOrEmpty(strAut) OrElse mbEnableVoidSelection Then
                    mridInvalidKey = kId
                    HasError = True
                    SelectedItem = Nothing
                    Exit Sub
                End If
            End If

            SelectedItem = rd
            mridInvalidKey = Nothing
            HasError = False
            ' A resolved typed value is treated like an automatic choice, so OnPostFill will
            ' announce it.
            mbInitializedWithDefaultValue = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Owner-draws only the hidden rows, and only when StrikeTroughHiddenItems is on: their
    ''' display-member text (or ToString) is drawn over the standard background and focus box, then
    ''' a black line is drawn across the middle of the row.
    ''' </summary>
    Private Sub ucSftCombo_DrawItem(sender As Object, e As DrawItemEventArgs) Handles Me.DrawItem
        Dim objItem As Object = If(e.Index < MyBase.Items.Count, MyBase.Items(e.Index), Nothing)

        If StrikeTroughHiddenItems AndAlso
           Not (objItem Is Nothing) AndAlso
           Not (mHiddenItems Is Nothing) AndAlso mHiddenItems.Contains(TryCast(objItem, clRowData)) Then

            Dim Name As String
            If IsNotEmpty(DisplayMember) Then

                Name = MakeText(objItem.GetType.GetProperty(DisplayMember).GetValue(objItem))
            Else
                Name = objItem.ToString
            End If

            e.DrawBackground()
            Using g = New SolidBrush(ForeColor)
                e.Graphics.DrawString(Name, Font, g, New Point(e.Bounds.Left + 2, e.Bounds.Top + 2), StringFormat.GenericTypographic)
            End Using
            e.DrawFocusRectangle()
            e.Graphics.DrawLine(Pens.Black,
                                    New Point(0, e.Bounds.Top + e.Bounds.Height \ 2),
                                    New Point(e.Bounds.Right, e.Bounds.Top + e.Bounds.Height \ 2))
        End If
    End Sub

#Region "OtherMethods"

    ' find a list item by full identifier (or key) and owner (not by display text)
    Public Function FindItem(rid As clRowIdentifier, Optional bSearchHidden As Boolean = False) As clRowData
        ' Finds a row by identifier, then by display text equal to the identifier's key. A
        ' dummy-table identifier also matches by key alone, so free-text values can be mapped back
        ' to real rows. With bSearchHidden only mHiddenItems is searched, so callers check that
        ' the hidden list exists first. Errors are reported through ShowError and the search
        ' continues.
        If rid Is Nothing Then
            Return Nothing
        End If

        Try
            ' First find an exact match.
            For Each row In If(bSearchHidden, mHiddenItems, Items)
                If row.Identifier = rid OrElse
                   ((rid.Table Is DummyTable()) AndAlso row.Key = rid.Key) Then
                    Return row
                End If
            Next row
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

        Try
            ' Then find text rows (for invalid ID rurpose).
            For Each row In If(bSearchHidden, mHiddenItems, Items)
                If row.ComboText = rid.Key OrElse
                   row.ComboTextChained = rid.Key Then
                    Return row
                End If
            Next row
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Yields the visible rows first, then the hidden ones when requested, so a visible row wins
    ''' when both match.
    ''' </summary>
    Private Iterator Function GetAllItems(bIncludeHidden As Boolean) As IEnumerable(Of clRowData)
        For Each item In mItems
            Yield item
        Next
        If mHiddenItems IsNot Nothing AndAlso bIncludeHidden Then
            For Each hidden In Me.mHiddenItems
                Yield hidden
            Next
        End If
    End Function


    ' Find the list item by text rather than ID.
    ' This is used to test valid values.
    Public Function FindItemByText(strKey As String, Optional bAlsoSearchHidden As Boolean = False) As clRowData
        ' Like FindItem but starting from a key string: a key match anywhere in the sequence wins
        ' over a display-text match, since the key pass runs over all rows first.
        Try
            ' First find an exact match.
            For Each rRow In GetAllItems(bAlsoSearchHidden)
                If rRow.Identifier.Key = strKey Then
                    Return rRow
                End If
            Next rRow
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

        Try
            ' Then find text rows (for invalid ID rurpose).
            For Each rRow In GetAllItems(bAlsoSearchHidden)
                If rRow.ComboText = strKey OrElse
                   rRow.ComboTextChained = strKey Then
                    Return rRow
                End If
            Next rRow
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

    ' Add Validator Functionality.
    Private moValidatorControl As ucCustomFormValidationResult = Nothing

    ''' <summary>
    ''' Setting a validator type creates the validator control on first use, hidden and positioned
    ''' left of the combo; setting enNone disposes it. Assigning the current type does nothing.
    ''' </summary>
    Public Shadows Property ValidatorType As clControlValidatorType Implements ICustomFormValidatingControl.ValidatorType
        Get
            If moValidatorControl Is Nothing Then Return clControlValidatorType.enNone
            Return moValidatorControl.ValidatorType
        End Get
        Set(value As clControlValidatorType)
            If ValidatorType = value Then Exit Property

            If value = clControlValidatorType.enNone Then
                If Not (moValidatorControl Is Nothing) Then
                    moValidatorControl.Dispose()
                    moValidatorControl = Nothing
                End If
                Exit Property
            End If

            If moValidatorControl Is Nothing Then
                moValidatorControl = New ucCustomFormValidationResult
                UpdateValidationErrorIconPosition()
                moValidatorControl.Visible = False
            End If
            moValidatorControl.ValidatorType = value
        End Set
    End Property

    Private mstrValidatorRegEx As String
    Public Shadows Property ValidatorRegEx As String Implements ICustomFormValidatingControl.ValidatorRegEx
        Get
            Return mstrValidatorRegEx
        End Get
        Set(value As String)
            mstrValidatorRegEx = value
        End Set
    End Property

    Private mstrValidatorErrorMessage As String

    Public Shadows Property ValidatorErrorMessage As String Implements ICustomFormValidatingControl.ValidatorErrorMessage
        Get
            Return mstrValidatorErrorMessage
        End Get
        Set(value As String)
            mstrValidatorErrorMessage = value
        End Set
    End Property

    Friend ReadOnly Property ValidationResult As clControlValidatorResult
        Get
            If moValidatorControl Is Nothing Then Return Nothing
            Return moValidatorControl.ValidationResult
        End Get
    End Property

    Public Overloads Property ValidationErrorPreventsSave As mdTypes.enOnOffDefault = mdTypes.enOnOffDefault.Default Implements ICustomFormValidatingControl.ValidationErrorPreventsSave

    Public Sub Validate() Implements ICustomFormValidatingControl.Validate
        Call Validate(True)
    End Sub


    ' Add Validator Functionality.
    Public Sub Validate(lostFocus As Boolean)
        ' Validate control.
        If Not (moValidatorControl Is Nothing) Then
            ' Custom-script validation is delegated to ValidateControlData handlers; other types
            ' copy the pattern and message into the validator before it checks this control.
            If ValidatorType = clControlValidatorType.enCustomScript Then
                RaiseEvent ValidateControlData(Me, moValidatorControl.ValidationResult)
            Else
                moValidatorControl.ValidatorRegEx = mstrValidatorRegEx
                moValidatorControl.ValidatorErrorMessage = mstrValidatorErrorMessage
                moValidatorControl.Validate(Me)
            End If

            ' A passing result takes the icon out of the parent's controls; anything else
            ' repositions it, adds it to the parent if missing and shows it.
            If moValidatorControl.ValidationResult?.Result = clControlValidatorResult.enValidationResult.enOK Then
                moValidatorControl.Hide()
                If Parent.Controls.Contains(moValidatorControl) Then
                    Parent.Controls.Remove(moValidatorControl)
                End If
            Else
                UpdateValidationErrorIconPosition()
                If Not Parent.Controls.Contains(moValidatorControl) Then
                    Parent.Controls.Add(moValidatorControl)
                End If
                moValidatorControl.Visible = True
            End If
        End If
    End Sub

    Private Sub UpdateValidationErrorIconPosition()
        ' The icon sits immediately left of the combo, one pixel below its top.
        moValidatorControl.Location = New Point(Left - moValidatorControl.Width, Top + 1)
    End Sub

    ''' <summary>
    ''' Runs validation and returns the message only for a real failure, and only when the Tag names
    ''' a field under "set". When the field is known in FieldMap, its friendly header is prepended,
    ''' giving "Header: message".
    ''' </summary>
    Public Function GetValidationError() As String Implements ICustomFormValidatingControl.GetValidationError
        Validate()
        If moValidatorControl Is Nothing OrElse
           moValidatorControl.ValidationResult Is Nothing OrElse
           moValidatorControl.ValidationResult.Result.IsAnyOf(clControlValidatorResult.enValidationResult.enOK, clControlValidatorResult.enValidationResult.enNotChecked) Then Return Nothing

        Dim strError As String = moValidatorControl.ValidationResult.Message
        Dim tagProp = New clTagHandler(MakeText(Tag))
        Dim strField = tagProp("set")

        If mdTools.IsEmpty(strField) Then Return Nothing

        ' Improve error message if possible.
        If FieldMap.ContainsKey(strField) Then
            strError = FieldMap(strField).FriendlyHeader & ": " & strError
        End If

        Return strError
    End Function

#End Region

    Protected Overrides Sub Dispose(disposing As Boolean)

        ' The error provider is disposed only on an STA thread that owns the control; disposal
        ' errors are ignored.
        If Not moErrorProvider Is Nothing AndAlso
           Threading.Thread.CurrentThread.GetApartmentState = Threading.ApartmentState.STA AndAlso
           Not InvokeRequired Then
            Try
                moErrorProvider.Dispose()
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
            moErrorProvider = Nothing
        End If

        If Not moValidatorControl Is Nothing AndAlso
           Not InvokeRequired Then
            moValidatorControl.Dispose()
            moValidatorControl = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnCreateControl()
        ' Applies theme styling before the handle exists and sets the standard item height, then
        ' subclasses the window returned by Win32.GetWindow for this combo so that its selection
        ' messages are filtered.
        If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode Then clTheme.Current.StyleControl(Me)
        ItemHeight = ucCustomForm.GetDefaultComboBoxItemHeight
        MyBase.OnCreateControl()
        Dim hWndEditCtl = Win32.GetWindow(New Runtime.InteropServices.HandleRef(Me, Handle), 5)
        editCtl = New SubClassComboboxEditCtl(hWndEditCtl)

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_PAINT As Integer = &HF
        Const WM_SIZE As Integer = &H5
        Const WM_MOUSEWHEEL As Integer = &H20A

        ' Mouse-wheel messages are swallowed, so the wheel never changes the selection.
        If m.Msg = WM_MOUSEWHEEL Then
            m.Result = IntPtr.Zero
            Return

            ' Is this a WM_PAINT message?
        ElseIf m.Msg = WM_PAINT Then
            ' Themed painting lets the native control paint into the device context first, then
            ' draws the theme's combo frame over it. A zero WParam means that the paint must start
            ' with BeginPaint; otherwise WParam already carries the DC.
            If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode Then
                ' Is this an internal WM_PAINT message?
                Dim isBeginPaint = (m.WParam = IntPtr.Zero)
                Using ps = If(isBeginPaint, New Win32.BeginPaintScope(New System.Runtime.InteropServices.HandleRef(Me, m.HWnd)), Nothing)

                    ' Use existing HDC from BeginPaintScope if doing BeginPaint, otherwise use WParam as HDC when not null
                    Dim hdc = If(isBeginPaint, ps.HDC, New System.Runtime.InteropServices.HandleRef(Me, m.WParam))

                    ' Put the HDC into WParam
                    m.WParam = hdc.Handle

                    ' Call DefWndProc with this modified message
                    Me.DefWndProc(m)

                    ' Draw the borders
                    Using gfx = Graphics.FromHdc(m.WParam)
                        clTheme.Current.DrawComboBox(gfx, Me, Focused)
                    End Using

                End Using
            Else
                MyBase.WndProc(m)

            End If

        ElseIf m.Msg = WM_SIZE AndAlso Not editCtl Is Nothing Then
            ' Each resize re-arms the edit subclass so that the next qualifying selection message
            ' is neutralised again.
            editCtl.mbIgnoreEmSetSel = True
            MyBase.WndProc(m)
        Else
            MyBase.WndProc(m)
        End If

    End Sub

    ' Use theme color for border when window is inactive.
    ' http://www.codeproject.com/Articles/10038/ComboBox-with-custom-border-color
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Not called (overridden by WndProc).
        MyBase.OnPaint(e)
        ' Draws the theme frame without the focused look when this handler does run.
        If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode Then clTheme.Current.DrawComboBox(e.Graphics, Me, False)

    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Add KeyDown eventhandeling.
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)

        ' Ctrl+A switches autocomplete off before selecting all text, so that suggestions do not
        ' replace the selection.
        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.A Then
            If AutoCompleteMode <> AutoCompleteMode.None Then
                AutoCompleteMode = AutoCompleteMode.None
            End If
            SelectAll()
            e.Handled = True
            Exit Sub
        ElseIf (e.KeyValue > 32 AndAlso e.KeyValue <= 90) OrElse (e.KeyValue >= 96 AndAlso e.KeyValue <= 105 AndAlso Not DroppedDown) Then
            ' drop down combo, if a valid key is pressed and the combo is NOT dropped down
            DroppedDown = True
        End If

        MyBase.OnKeyDown(e)

    End Sub

    ''' <summary>
    ''' While the list is open, completes the typed prefix with the first matching row and selects
    ''' the appended part. For example, typing "Mi" with a row "Miller" shows "Miller", with
    ''' selection start 2 and length 4. Return commits the exact match and moves to the next
    ''' control; navigation keys bypass all of this and the base handler.
    ''' </summary>
    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        Dim cSelection As String
        Dim nPos As Integer
        Dim nLength As Integer
        Select Case e.KeyCode
            Case Keys.Escape
                DroppedDown = False
            Case Keys.Back, Keys.ShiftKey, Keys.ControlKey, Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down, Keys.Delete
                GoTo BubbleKey
        End Select

        If DroppedDown Then
            cSelection = Text
            nPos = SelectionStart
            nLength = SelectionLength
            If e.KeyCode <> Keys.Return Then
                If nLength > 0 Then
                    ' With a selection active, only the text before the caret counts as typed, so
                    ' the previously appended part is not searched for.
                    If nPos < cSelection.Length Then
                        cSelection = cSelection.Substring(0, nPos)
                    End If
                End If
            End If

            ' The base list index is used to read the shadowing Items list.
            Dim n = FindString(cSelection)
            If n >= 0 Then
                Dim Item As clRowData
                Dim s As String
                Dim cRepl As String
                Item = Items.Item(n)

                s = If(ShowAllColumnsInTextbox, Item.ComboTextChained, Item.ComboText)
                cRepl = If(cSelection.Length < s.Length, s.Substring(cSelection.Length), "")
                Text = cSelection & cRepl
                SelectionStart = cSelection.Length
                SelectionLength = cRepl.Length
                If e.KeyCode = Keys.Return Then
                    DroppedDown = False
                    SelectedIndex = FindStringExact(Text)

                    ' pass Return Key to other controls
                    FindForm.SelectNextControl(Me, True, True, True, True)
                    e.Handled = True
                End If
            End If
        ElseIf e.KeyCode = Keys.Return Then
            ' pass Return Key to other controls
            Parent.SelectNextControl(Me, True, True, True, True)
        End If

        MyBase.OnKeyUp(e)
BubbleKey:
    End Sub

End Class
