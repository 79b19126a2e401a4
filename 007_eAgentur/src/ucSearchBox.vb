' A text box that looks up database records as the user types, maps the chosen row's key to a
' display text, and draws a search icon in the window frame that opens or closes a suggestion
' popup. Setting DataQuery builds the SQL strings used later. Typing raises TextChanged, which
' runs Search to fill the shared dropdown. The popup reports suggestions and selections back
' through events, and the suggested completion is drawn during WM_PAINT. Enter, losing focus or
' closing the dropdown resolves the text to a key through SetSelectedKeyInternal, which raises
' Change and notifies a linked sub-category control. mbLockEvents keeps programmatic text changes
' from starting new searches.
Option Explicit On
Option Strict Off

Imports System.Data.Common
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports eAgentur.Net.Tools
Imports System.ComponentModel
Imports eAgentur.Meldewesen
Imports mimevel
Imports System.IO.Pipes
Imports System.Windows.Interop

''' <summary>
''' Implements the custom-form, validating and category-filter interfaces, so its key can be read
''' and written through Data, it can show a validation icon, and it can filter or be filtered by
''' another control.
''' </summary>
Public Class ucSearchBox
    Inherits TextBox
    Implements ICustomFormControl
    Implements ICustomFormValidatingControl
    Implements ICategoryFilterControl

    Public ToolTipText As String

    ''' <summary>
    ''' Holds one lookup result: Key is the decoded first column and Value is the display text built
    ''' from the other columns. A Nothing Key means no row matched.
    ''' </summary>
    Structure KVP
        Public Key As String
        Public Value As String
    End Structure

    ''' <summary>
    ''' Matches the layout that WM_NCCALCSIZE passes in LParam when WParam is non-zero. WndProc
    ''' reads it in that case.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NCCALCSIZE_PARAMS
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public rgrc() As garveLin.Net.Tools.COMInterfaces.RECT
        Public lppos As WINDOWPOS
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure WINDOWPOS
        Public hWnd As IntPtr
        Public hWndInsertAfter As IntPtr
        Public x As Integer
        Public y As Integer
        Public cx As Integer
        Public cy As Integer
        Public flags As Integer
    End Structure

    Private mbAlwaysReadOnly As Boolean
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AlwaysReadOnly As Boolean
        Get
            Return Me.mbAlwaysReadOnly
        End Get
        Set(ByVal value As Boolean)
            Me.mbAlwaysReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Created with this control and supplies the control name and tag handler that ControlName,
    ''' the DataQuery setter ("lookup") and GetValidationError ("set") read.
    ''' </summary>
    Private moExtension As clCustomFormControlExtension = New clCustomFormControlExtension(Me)
    Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    ''' <summary>
    ''' The search icon child. The constructor replaces this instance. Its click and hover are
    ''' turned into window messages for this control's WndProc, so the icon and the icon area of the
    ''' frame behave the same way.
    ''' </summary>
    Private WithEvents moIcon As ucMimevelPictureBox = New ucMimevelPictureBox()

    Private mctrCategoryControl As ICustomFormControl
    Private mctrSubCategoryControl As ICategoryFilterControl
    Private mctrEAChangedForm As IEAChanged
    Private Const mclSpacer As Integer = 3
    Private bMouseMove As Boolean = False

    Public Property MouseHovering As Boolean
        Get
            Return bMouseMove
        End Get
        Set(value As Boolean)
            bMouseMove = value
        End Set
    End Property

    ''' <summary>
    ''' Raised by Validate only when ValidatorType is enCustomScript. Handlers write their verdict
    ''' into the ByRef result, which is the validator icon's own result object.
    ''' </summary>
    Public Event ValidateControlData(sender As Object, ByRef result As clControlValidatorResult)

    ''' <summary>
    ''' Raised by OnSelectedKeyChanged when the key changes. This class also handles it to
    ''' revalidate.
    ''' </summary>
    Public Event Change(eventSender As Object, eventArgs As EventArgs)


    ''' <summary>
    ''' Copied to the popup when the popup is created. The DataQuery setter sets it to True when the
    ''' query uses more than one table.
    ''' </summary>
    Public Property GroupByField As Boolean = False

    Private Const WM_NCPAINT As Integer = &H85
    Private Const WM_NCCALCSIZE As Integer = &H83
    Private Const WVR_VALIDRECTS As Integer = &H400
    Private Const WVR_REDRAW As Integer = &H300
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_PARENTNOTIFY As Integer = &H210
    ''' <summary>
    ''' Returned from WM_NCHITTEST while the pointer is over the icon, so Windows treats that spot
    ''' as a non-client area and not as editable text.
    ''' </summary>
    Private Const HTMENU As Integer = 5

    ''' <summary>
    ''' Used by DoNcPaint to get a device context for the whole window, including the frame area
    ''' where the themed search box is drawn.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetDCEx(ByVal hWnd As IntPtr, ByVal hrgnClip As IntPtr, ByVal DeviceContextValues As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As Integer, ByVal wParam As Integer, <MarshalAs(UnmanagedType.IUnknown)> ByRef editOle As Object) As Integer
    End Function

    Private Shared brushCache As New Dictionary(Of Color, Brush)


    ''' <summary>
    ''' True while text is assigned from code, so ucSearchBox_TextChanged neither searches nor
    ''' clears the key for text the user did not type.
    ''' </summary>
    Private mbLockEvents As Boolean = False
    Private _CategoryControlName As String
    Private _CategoryFilterFieldID As String
    Private moIcon_Width As Integer = 0
    ''' <summary>
    ''' Factor last passed to ScaleControl. The icon width is divided by it, so each call scales
    ''' relative to the previous one.
    ''' </summary>
    Private mnCurrentScaleFactor As SizeF = New SizeF(1, 1)

    ''' <summary>
    ''' Key last reported through Change. SetSelectedKeyInternal and Changed compare the current key
    ''' against it.
    ''' </summary>
    Private mstrOldKey As String
    ''' <summary>
    ''' Key that CancelChanges restores. It is set by the SelectedKey setter and by accepting with
    ''' Enter.
    ''' </summary>
    Private mstrInitialKey As String
    Private mstrValueFromDb As String = Nothing
    ''' <summary>
    ''' Current selected key. It can be Nothing, or free text when unknown values are allowed.
    ''' </summary>
    Private mstrSelectedKey As String

    ''' <summary>
    ''' Backs DataQuery. All SQL strings below are derived from it.
    ''' </summary>
    Private mAutoCompleteSQL As clSQLQueryNew
    Private mSearchSQL As String
    ''' <summary>
    ''' Query for the first row of DataQuery, used as the fallback selection and by GetDefaultOwner.
    ''' </summary>
    Private mDefaultSQL As String
    ''' <summary>
    ''' True when the key came from DefaultValue or the default entry and not from the user.
    ''' OnPostFill uses it to raise Change once.
    ''' </summary>
    Private mbInitializedWithDefaultValue As Boolean = False

    ''' <summary>
    ''' Filled by AutocompleteList_ItemSuggested. SuggestedText is drawn as a completion after the
    ''' typed text, and arrow keys or Ctrl+A turn it into real text. SetSelectedKeyInternal clears
    ''' both.
    ''' </summary>
    Public SuggestionKey As String = Nothing
    Public SuggestedText As String = Nothing

    ''' <summary>
    ''' Created on the first Search and set to Nothing whenever DataQuery changes, so the next
    ''' Search builds a popup from the new query.
    ''' </summary>
    Private WithEvents AutocompleteList As ucSearchPopUp

    ''' <summary>
    ''' Row limit handed to the popup. AutocompleteList_ItemSelected raises it briefly to show all
    ''' matches.
    ''' </summary>
    Public Property MaxDropDownItems As Integer = 20

    ''' <summary>
    ''' Opens the suggestion dropdown and filters it by the current text. It does nothing when the
    ''' control is disabled or read-only, or has no DataQuery.
    ''' </summary>
    Public Sub Search()
        If Not Enabled OrElse Me.ReadOnly Then
            Exit Sub
        End If
        If DataQuery Is Nothing Then Exit Sub


        ' The popup is built once per DataQuery, using the autocomplete SQL and "%" as the
        ' wildcard passed to the popup.
        If AutocompleteList Is Nothing Then
            AutocompleteList = New ucSearchPopUp()
            AutocompleteList.GroupByField = Me.GroupByField
            AutocompleteList.TextBox = Me
            AutocompleteList.Visible = True
            AutocompleteList.SetAutoCompleteSQL(GetQueryForAutoComplete(), MaxDropDownItems, "%")
        End If

        ' if required, display above
        Dim location As Point = PointToScreen(New Point(0, Me.Height))
        ' The dropdown normally opens just below the control. It is moved 200 pixels up and
        ' shifted right by the control width minus the icon width only when the control bottom is
        ' more than 200 pixels down and less than 50 pixels remain to the working area bottom.
        ' Example: bottom at Y=1000 on a screen whose working area ends at 1040 leaves 40, so the
        ' list opens at Y=800.
        If location.Y > 200 Then
            Dim screen As Screen = Screen.FromPoint(location)
            Dim workingArea As Rectangle = screen.WorkingArea


            If workingArea.Bottom - location.Y < 50 Then
                location.Y = location.Y - 200
                location.X = location.X + (Me.Width - Me.moIcon.Width)
            End If
        End If

        ucPopupDropdownForm(Of ucSearchPopUp).Instance.ShowDropdown(AutocompleteList, location)

        ' Filtering runs after ShowDropdown, so the list is already placed when the rows for the
        ' current text arrive.
        AutocompleteList.Filter()
    End Sub

    ' returns true if the control should remain focused when leaving/losing focus
    Private Function HandleLeaveOrLostFocus() As Boolean
        If AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then

            If AutocompleteList.Focused AndAlso Not ucPopupDropdownForm(Of ucSearchPopUp).Instance.Focused Then
                ' focus is temporarily in the combobox while in the process of moving to the dropdown control
                ' when clicking the combobox, OnLostFocus is called before OnMouseDown
                ' MouseXXX events are not called when the ENtfernen button is clicked
                Return False
            End If

            AcceptOrCancelOnFocusLost()
        Else
            AcceptOrCancelOnFocusLost()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Base LostFocus runs only when HandleLeaveOrLostFocus returns True, so listeners are not told
    ''' about the short focus move into the dropdown.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(e As EventArgs)
        If HandleLeaveOrLostFocus() Then
            MyBase.OnLostFocus(e)
        End If
    End Sub

    ''' <summary>
    ''' The text is resolved on Leave only when mdTools.DebugMode(False) is true. Otherwise only
    ''' OnLostFocus does it. The base Leave always runs.
    ''' </summary>
    Protected Overrides Sub OnLeave(e As EventArgs)
        If mdTools.DebugMode(False) Then
            HandleLeaveOrLostFocus()
        End If
        MyBase.OnLeave(e)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
    End Sub

    ''' <summary>
    ''' Home, End, Left and Right first make the suggested completion real text, so the caret moves
    ''' inside the full suggestion. The Text setter locks events, so this starts no new search.
    ''' </summary>
    Protected Overrides Sub OnPreviewKeyDown(e As PreviewKeyDownEventArgs)
        Select Case e.KeyData
            Case Keys.End, Keys.Home, Keys.Left, Keys.Right
                If SuggestedText IsNot Nothing Then
                    Text = SuggestedText
                End If
        End Select
        MyBase.OnPreviewKeyDown(e)
    End Sub

    ''' <summary>
    ''' Keyboard handling for the dropdown. It runs after OnPreviewKeyDown, so navigation keys
    ''' already see the adopted suggestion.
    ''' </summary>
    Private Sub ucSearchBox_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyData
            ' Enter accepts the current suggestion only while the list is open. It stores the
            ' result as both old and initial key, so a later Escape restores this choice and no
            ' second Change is raised. Handled stops the key reaching the text box.
            Case Keys.Enter
                If AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then
                    AutocompleteList.FocusFirstItem()
                    AcceptCurrentTextBoxText()
                    mstrOldKey = mstrSelectedKey
                    mstrInitialKey = mstrSelectedKey
                    e.Handled = True
                End If
            ' With the list open, Escape or F4 restores the initial key and hides the list. With
            ' it closed, F4 selects all text and opens the search, while Escape only restores the
            ' initial key.
            Case Keys.Escape, Keys.F4
                If AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then
                    CancelChanges()
                    AutocompleteList.Visible = False
                ElseIf e.KeyData = Keys.F4 Then
                    Me.SelectAll()
                    Search()
                ElseIf e.KeyData = Keys.Escape Then
                    CancelChanges()
                End If
            ' Down reopens an existing popup directly under the control, without the upward move
            ' Search uses, and moves focus into the first row when there is one. Before the first
            ' Search there is no popup, and Down does nothing.
            Case Keys.Down
                If Me.Enabled AndAlso Not Me.ReadOnly AndAlso AutocompleteList IsNot Nothing Then
                    If Not AutocompleteList.Visible Then
                        AutocompleteList.Visible = True
                        ucPopupDropdownForm(Of ucSearchPopUp).Instance.ShowDropdown(AutocompleteList, Me.PointToScreen(New Point(0, Me.Height)))
                    End If
                    If AutocompleteList.Items.Count > 0 Then
                        AutocompleteList.FocusFirstItem()
                    End If
                End If
            ' Ctrl+A adopts the suggestion, then selects all text from a one-shot 100 ms timer.
            ' The tick runs from the message loop after this key has been processed, and the
            ' handler disposes the timer, so it fires only once.
            Case Keys.Control Or Keys.A
                If TypeOf sender Is TextBox Then
                    If SuggestedText IsNot Nothing Then
                        SetText(SuggestedText)
                    End If
                    Dim tmr As Timer = New Timer()
                    tmr.Interval = 100
                    AddHandler tmr.Tick, Sub()
                                             tmr.Dispose()
                                             Me.SelectAll()
                                         End Sub
                    tmr.Start()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Hides an open popup before disposing. The validation icon is disposed only on the thread
    ''' that owns the handle.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then
            AutocompleteList.Visible = False
        End If
        If moValidatorControl IsNot Nothing AndAlso Not Me.InvokeRequired Then
            moValidatorControl.Dispose()
            moValidatorControl = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' set key and control text according to current text in textbox
    Private Sub AcceptOrCancelOnFocusLost()
        Try
            Dim strSearch As String = SuggestedText
            If strSearch Is Nothing Then
                strSearch = Text
            End If

            Dim oKVP As KVP = New KVP()
            If DataQuery IsNot Nothing AndAlso Not String.IsNullOrEmpty(strSearch) Then
                ' First case: more than one field of the first field's table has a FieldID ending
                ' in "000". nLast000Field is the index of the last such field. With
                ' ShowAllColumnsInTextbox, the text is cut to its comma part at nLast000Field-1.
                ' Example: the last "000" field at index 2 and text "a, b, c" give "b".
                If DataQuery.Fields.Count > 1 AndAlso DataQuery.Fields.Where(Function(x) TypeOf (x) Is mdFieldmap.FieldMap.Entry AndAlso DirectCast(x, mdFieldmap.FieldMap.Entry).FieldID.EndsWith("000") AndAlso DirectCast(x, mdFieldmap.FieldMap.Entry).TableID = DirectCast(DataQuery.Fields(0), mdFieldmap.FieldMap.Entry).TableID).Count > 1 Then
                    Dim nLast000Field As Integer = DataQuery.Fields.LastIndexOf(DataQuery.Fields.Where(Function(x) DirectCast(x, mdFieldmap.FieldMap.Entry).FieldID.EndsWith("000") AndAlso DirectCast(x, mdFieldmap.FieldMap.Entry).TableID = DirectCast(DataQuery.Fields(0), mdFieldmap.FieldMap.Entry).TableID).Last)
                    If ShowAllColumnsInTextbox Then strSearch = GetKeyFromText(strSearch, nLast000Field - 1)

                    ' When the first field itself ends in "000", the key is looked up with
                    ' mSearchSQL. Otherwise a one-column query returns field 0 of the row whose
                    ' last "000" field equals the text, restricted by DataQuery's own conditions.
                    If DirectCast(DataQuery.Fields(0), mdFieldmap.FieldMap.Entry).FieldID.EndsWith("000") Then
                        oKVP = Query(strSearch)
                    Else
                        Dim fld As ISQL = DataQuery.Fields(nLast000Field)
                        Dim oSQL As clSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)
                        oSQL.Fields.Add(DataQuery.Fields(0))
                        oSQL.Where.Parts.AddRange(DataQuery.Where.Parts)
                        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionWithParameter(fld, "Search", eAgentur.enClause_Operator.Clause_Equals))
                        Using dr As DbDataReader = DataReaderForSearch(oSQL.GetSQL(), strSearch)
                            If dr.Read Then
                                oKVP.Key = mdTypes.MakeText(dr.GetValue(0))
                            End If
                        End Using
                    End If
                Else

                    ' Second case: two fields, or three fields drawn from two tables. The key is
                    ' the first field of the row whose second field equals the text exactly.
                    If DataQuery.Fields.Count = 2 OrElse (DataQuery.Fields.Count = 3 AndAlso Me.mAutoCompleteSQL.Fields.Tables.Count = 2) Then
                        Dim fld As ISQL = DataQuery.Fields(1)
                        Dim oSQL As clSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)
                        oSQL.Fields.Add(DataQuery.Fields(0))
                        Dim lstSearch As List(Of String) = New List(Of String)
                        lstSearch.Add(strSearch)
                        ' With two tables and all columns shown, the text before the last comma is
                        ' tried as a second candidate. Example: "abc, def" is tried as itself and
                        ' as "abc". A comma at position 0 or 1 adds no candidate.
                        If mAutoCompleteSQL.Fields.Tables.Count = 2 AndAlso ShowAllColumnsInTextbox Then
                            oSQL.Fields.Add(DataQuery.Fields(2))

                            Dim nPos As Integer = strSearch.LastIndexOf(","c)
                            If nPos > 1 Then
                                lstSearch.Add(strSearch.Left(nPos))
                            End If
                        End If

                        oSQL.Where.Parts.AddRange(DataQuery.Where.Parts)
                        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionWithParameter(fld, "Search", eAgentur.enClause_Operator.Clause_Equals))


                        ' Each candidate that finds a row overwrites the key, so a match on the
                        ' later, shorter candidate wins.
                        For Each strSearch In lstSearch
                            Using dr As DbDataReader = DataReaderForSearch(oSQL.GetSQL(), strSearch)
                                If dr.Read Then
                                    oKVP.Key = mdTypes.MakeText(dr.GetValue(0))
                                End If
                            End Using
                        Next strSearch
                    Else
                        ' Other field layouts keep the text as entered, without resolving a key.
                        ' The Finally block still closes the popup.
                        SetText(strSearch)
                        Exit Sub
                    End If
                End If
            End If


            ' Outcome order: a found key is selected. Then AllowUnknownValue keeps the text as the
            ' key. Then UnselectEnabled clears the selection. Otherwise the initial key is
            ' restored.
            If oKVP.Key IsNot Nothing Then
                Me.SetSelectedKeyInternal(oKVP.Key, False)
            ElseIf Me.AllowUnknownValue Then
                Me.SetSelectedKeyInternal(Me.Text, False)
            ElseIf Me.UnselectEnabled Then
                Me.SetSelectedKeyInternal(Nothing, False)
                ' SetSelectedKeyInternal has already reset SuggestionKey, so this call selects
                ' nothing again and only closes the list.
                Me.AcceptCurrentTextBoxText()
            Else
                Me.CancelChanges()
            End If
        Catch
            Me.Text = mstrOldKey
        Finally
            ' The popup is closed on every path, including the early Exit Sub and exceptions.
            Me.CloseAutoCompleteList()
        End Try
    End Sub

    ''' <summary>
    ''' Only user edits reach this handler, because code-set text is locked out. Empty text clears
    ''' the key when unselecting or unknown values are allowed, passing AllowUnknownValue as
    ''' forceValue. Any other text runs Search.
    ''' </summary>
    Private Sub ucSearchBox_TextChanged(sender As Object, e As EventArgs) Handles Me.TextChanged
        If mbLockEvents Then Exit Sub

        If Me.Text = String.Empty Then
            If UnselectEnabled OrElse AllowUnknownValue Then
                SetSelectedKeyInternal(Nothing, AllowUnknownValue)
            End If
        Else
            Me.Search()
        End If
    End Sub

    ''' <summary>
    ''' Assigning Text from code never searches. Typing changes the text through the edit control
    ''' and not through this setter, so it still raises TextChanged unlocked.
    ''' </summary>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get

        Set(value As String)
            mbLockEvents = True
            MyBase.Text = value
            mbLockEvents = False
        End Set
    End Property

    Private Sub SetText(strText As String)
        mbLockEvents = True
        Me.Text = strText
        mbLockEvents = False
    End Sub

    Public Sub Clear()
        SetText(String.Empty)
    End Sub

    ''' <summary>
    ''' Keeps the icon at the right edge, inside its right margin and the control padding, and as
    ''' tall as the control.
    ''' </summary>
    Private Sub ucSearchBox_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        moIcon.Left = Me.Width - moIcon.Width - moIcon.Margin.Right - Me.Padding.Right
        moIcon.Height = Me.Height
        MyBase.Invalidate()
    End Sub

    ''' <summary>
    ''' Stops WinForms from scaling the icon automatically. ScaleControl sizes it itself.
    ''' </summary>
    Protected Overrides ReadOnly Property ScaleChildren As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the selected key as an object. When the tag has a "filter" entry,
    ''' mSearchSQL is rebuilt around the new key, so that key is found even if DataQuery's filter
    ''' excludes it. SelectedKey then shows its text and raises Change if it differs.
    ''' </summary>
    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return SelectedKey
        End Get
        Set(value As Object)
            Dim sKey As String = MakeText(value)
            Dim ch As clTagHandler = New clTagHandler(MakeText(Tag))
            If ch.Exists("filter") Then
                mSearchSQL = GetQueryForSelect(sKey)
            End If
            SelectedKey = sKey
        End Set
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "SearchBox"
        End Get
    End Property

    Public Property Locked As Boolean
        Get
            Return Me.Enabled
        End Get
        Set(value As Boolean)
            Me.Enabled = value
        End Set
    End Property

    Public Property Alignment As Integer
        Get
            Return Me.TextAlign
        End Get
        Set(value As Integer)
            Me.TextAlign = value
        End Set
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Me.Extension.Name
        End Get
        Set(value As String)
            Me.Extension.Name = value
        End Set
    End Property

    Public Property CategoryControlName As String Implements ICategoryFilterControl.CategoryControlName
        Get
            Return _CategoryControlName
        End Get
        Set(value As String)
            _CategoryControlName = value
        End Set
    End Property

    Public Property CategoryFilterFieldID As String Implements ICategoryFilterControl.CategoryFilterFieldID
        Get
            Return _CategoryFilterFieldID
        End Get
        Set(value As String)
            _CategoryFilterFieldID = value
        End Set
    End Property

    ''' <summary>
    ''' Linking a category control also registers this control as that control's sub-category
    ''' control when both implement ICategoryFilterControl. Key changes there then call
    ''' CategoryControl_Change here.
    ''' </summary>
    Public Property CategoryControl As ICustomFormControl Implements ICategoryFilterControl.CategoryControl
        Get
            Return mctrCategoryControl
        End Get
        Set(value As ICustomFormControl)
            mctrCategoryControl = value
            If mctrCategoryControl IsNot Nothing Then
                mctrEAChangedForm = mdTools.FindAncestor(Of IEAChanged)(mctrCategoryControl, 100)

                ' continue setting sub category pointer
                Dim ctrCategoryFilterControl As ICategoryFilterControl = TryCast(value, ICategoryFilterControl)
                Dim ctrSubCategoryFilterControl As ICategoryFilterControl = TryCast(Me, ICategoryFilterControl)
                If ctrCategoryFilterControl IsNot Nothing AndAlso ctrSubCategoryFilterControl IsNot Nothing Then
                    ctrCategoryFilterControl.SubCategoryControl = ctrSubCategoryFilterControl
                End If

            Else
                mctrEAChangedForm = Nothing
            End If
        End Set
    End Property

    Public Property SubCategoryControl As ICategoryFilterControl Implements ICategoryFilterControl.SubCategoryControl
        Get
            Return mctrSubCategoryControl
        End Get
        Set(ByVal value As ICategoryFilterControl)
            mctrSubCategoryControl = value
        End Set
    End Property

    Public ReadOnly Property FilterKey As String Implements ICategoryFilterControl.FilterKey
        Get
            Return Me.SelectedKey
        End Get
    End Property

    ''' <summary>
    ''' Reacts only to changes of its own linked category control, and refills this control from the
    ''' session data block.
    ''' </summary>
    Friend Sub CategoryControl_Change(Sender As Object) Implements ICategoryFilterControl.CategoryControl_Change


        If Sender Is Me.mctrCategoryControl Then
            ' neu: controls mit Kategorie Filter (auf Enabled Änderungen) immer neu anzeigen
            mdGlobals.SessionInfo.DataBlock.FillControlList(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sends a synthesized WM_LBUTTONDOWN with the pointer in client coordinates, Y in the high
    ''' word and X in the low word. WndProc then toggles the dropdown as for a click on the icon
    ''' area. Example: a click at (150, 8) gives lParam 8*65536+150 = 524438.
    ''' </summary>
    Private Sub moIcon_Click(sender As Object, e As EventArgs) Handles moIcon.Click
        Dim globalMousePosition As Point = Control.MousePosition
        Dim localMousePosition As Point = Me.PointToClient(globalMousePosition)
        Dim lParam As IntPtr = CType(localMousePosition.Y << 16 Or localMousePosition.X, IntPtr)
        Dim m As Message = New Message() With {
           .HWnd = Me.Handle,
           .Msg = WM_LBUTTONDOWN,
           .WParam = IntPtr.Zero,
           .LParam = lParam
        }
        Me.WndProc(m)
    End Sub

    ''' <summary>
    ''' Runs the hover position through WndProc's hit-test branch, using the same coordinate packing
    ''' as a click.
    ''' </summary>
    Private Sub moIcon_MouseEnter(sender As Object, e As EventArgs) Handles moIcon.MouseHover
        Dim globalMousePosition As Point = Control.MousePosition
        Dim localMousePosition As Point = Me.PointToClient(globalMousePosition)
        Dim lParam As IntPtr = CType(localMousePosition.Y << 16 Or localMousePosition.X, IntPtr)
        Dim m As Message = New Message() With {
           .HWnd = Me.Handle,
           .Msg = WM_NCHITTEST,
           .WParam = IntPtr.Zero,
           .LParam = lParam
        }
        Me.WndProc(m)
    End Sub

    ''' <summary>
    ''' Custom message handling for painting the completion, reserving the frame, drawing the frame
    ''' and making the icon toggle the dropdown. bRaiseBaseClass decides whether the default
    ''' handling still runs at the end.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim bRaiseBaseClass As Boolean = True

        Try
            ' WM_PAINT: the edit control paints first, then the overlay is drawn on top inside a
            ' rectangle one pixel smaller on each side.
            If m.Msg = &HF Then
                MyBase.WndProc(m)
                Try
                    Using graphics As Graphics = System.Drawing.Graphics.FromHwnd(Me.Handle)
                        Dim bounds As Rectangle = Me.ClientRectangle
                        Dim sSearch As String
                        bounds.Inflate(-1, -1)
                        Using ScriptRenderer.Init(graphics, Me.Font, SystemColors.WindowText, Me.GetCurrentBackColor())

                            sSearch = Me.Text
                            ' The drawn string is the typed text plus the part of the suggestion
                            ' after it. Example: Text "ber" and SuggestedText "Berlin" give
                            ' "berlin".
                            If Me.SuggestedText IsNot Nothing AndAlso Me.Text.Length < Me.SuggestedText.Length Then sSearch = sSearch & Me.SuggestedText.Substring(Me.Text.Length)
                            ScriptRenderer.Analyze(sSearch)

                            ' When the suggestion starts with the typed text, ignoring case, the
                            ' range from the end of the typed text to the end is drawn, which is 3
                            ' to 6 in the example. Otherwise the current selection range is drawn.
                            If Not String.IsNullOrEmpty(Me.SuggestedText) AndAlso Me.SuggestedText.StartsWith(Me.Text, StringComparison.CurrentCultureIgnoreCase) Then
                                ScriptRenderer.DrawText(bounds, Me.Text.Length, sSearch.Length, HorizontalAlignment.Left)
                            ElseIf Me.SelectionLength > 0 Then
                                ScriptRenderer.DrawText(bounds, Me.SelectionStart, Me.SelectionStart + Me.SelectionLength, HorizontalAlignment.Left)
                            End If
                        End Using

                    End Using
                    ' The frame is redrawn after every client paint, so the themed box stays on
                    ' top of what the edit control drew.
                    DoNcPaint()

                Catch ex As Exception
                    mdLogger.LogException("ucSearchBox.WndProc", ex)
                End Try
            ElseIf m.Msg = WM_NCCALCSIZE Then

                ' WParam zero means LParam holds one RECT. The rectangle's height is recorded and
                ' the rectangle is written back as the base computed it.
                If m.WParam = IntPtr.Zero Then

                    MyBase.WndProc(m)


                    Dim rc As garveLin.Net.Tools.COMInterfaces.RECT = CType(m.GetLParam(GetType(garveLin.Net.Tools.COMInterfaces.RECT)), garveLin.Net.Tools.COMInterfaces.RECT)
                    moIcon_Width = rc.bottom - rc.top
                    m.Result = New IntPtr(1)
                    Marshal.StructureToPtr(rc, m.LParam, True)
                    m.Result = IntPtr.Zero
                    bRaiseBaseClass = False
                Else

                    MyBase.WndProc(m)
                    Dim sender_rect As NCCALCSIZE_PARAMS = CType(m.GetLParam(GetType(NCCALCSIZE_PARAMS)), NCCALCSIZE_PARAMS)

                    ' WParam non-zero: the base computes the client area, and the result asks
                    ' Windows to keep the valid rectangles and redraw.
                    m.Result = New IntPtr(WVR_VALIDRECTS Or WVR_REDRAW)
                End If
                ' Both WM_NCCALCSIZE branches already called the base, so returning here skips the
                ' second base call at the end.
                Return
            ElseIf m.Msg = WM_NCPAINT Then

                ' Windows draws the standard frame first, then DoNcPaint paints the themed search
                ' box over it. Result 1 and the cleared flag stop the frame being painted again.
                MyBase.WndProc(m)


                DoNcPaint()

                m.Result = New IntPtr(1)
                bRaiseBaseClass = False
            ElseIf m.Msg = WM_NCHITTEST Then
                ' Over the icon, the hit test answers HTMENU instead of letting the edit control
                ' claim the point.
                If IsMouseMessageInsideMoIcon(m.LParam) Then
                    m.Result = New IntPtr(HTMENU)
                    bRaiseBaseClass = False
                End If

            ElseIf m.Msg = WM_PARENTNOTIFY Then
                ' The low word of WParam names the child event. A left button press on a child at
                ' or right of the icon's left edge toggles the dropdown. LParam holds the click
                ' point, X in the low word and Y in the high word.
                If (m.WParam.ToInt32() And &HFFFF) = WM_LBUTTONDOWN Then
                    Dim pt As Point = New Point(m.LParam.ToInt32())
                    If moIcon.Left <= pt.X Then

                        If AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then
                            AutocompleteList.Visible = False
                        Else
                            ' Before opening, the current key is stored as the old key, and all
                            ' text is selected so typing replaces it.
                            mstrOldKey = SelectedKey
                            Me.Focus()
                            Me.SelectAll()
                            Search()
                        End If
                        bRaiseBaseClass = False
                    End If

                End If
            ElseIf m.Msg = WM_NCLBUTTONDOWN OrElse m.Msg = WM_LBUTTONDOWN Then

                ' Get the Point coordinates for the click event.
                Dim location As Point = New Point(m.LParam.ToInt32() And &HFFFF, m.LParam.ToInt32() >> 16)

                ' A left click at or right of the icon's left edge toggles the popup and is not
                ' passed on. Clicks left of it reach the edit control for caret placement.
                If moIcon.Left <= location.X Then

                    If AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then
                        AutocompleteList.Visible = False
                    Else
                        mstrOldKey = SelectedKey
                        Me.Focus()
                        Me.SelectAll()
                        Search()
                    End If
                    bRaiseBaseClass = False
                End If
            End If

        Catch ex As Exception
            ' MessageBox are evil, maybe just a problem in the window message pipe, when we returned from the handler
            mdTools.ShowError(ex, Nothing, True)
        End Try

        ' Reached for every message not fully handled above, including messages whose handler
        ' threw.
        If bRaiseBaseClass Then
            MyBase.WndProc(m)
        End If

    End Sub

    ''' <summary>
    ''' Unpacks X from the low word and Y from the high word, and tests them against the icon's
    ''' rectangle measured from the top of the control.
    ''' </summary>
    Private Function IsMouseMessageInsideMoIcon(lParam As IntPtr) As Boolean
        Dim location As Point = New Point(lParam.ToInt32() And &HFFFF, lParam.ToInt32() >> 16)
        Dim bounds As Rectangle = New Rectangle(moIcon.Left, 0, moIcon.Width, moIcon.Height)
        If bounds.Contains(location) Then
            Return True
        End If
        Return False
    End Function

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub


    ''' <summary>
    ''' The icon is sized from the change relative to the last factor, capped at the control height,
    ''' with a width at least as large as that height. It moves by the change in width, so its right
    ''' edge stays in place.
    ''' </summary>
    Protected Overrides Sub ScaleControl(factor As System.Drawing.SizeF, specified As System.Windows.Forms.BoundsSpecified)
        MyBase.ScaleControl(factor, specified)

        If moIcon IsNot Nothing Then

            Dim width As Integer = CInt(moIcon.Width * factor.Width / mnCurrentScaleFactor.Width)
            Dim height As Integer = CInt(moIcon.Height * factor.Height * mnCurrentScaleFactor.Height)

            mnCurrentScaleFactor = factor

            If height > Me.Height Then
                height = Me.Height
                width = Math.Max(height, moIcon.Width)
            End If

            Dim delta As Integer = moIcon.Width - width
            moIcon.Size = New Size(width, height)
            moIcon.Location = New Point(moIcon.Location.X + delta, 0)

            ' The image is picked from the larger side. Example: a 24 x 20 icon uses search_32,
            ' and anything over 32 uses search_48. Zoom keeps the picture's aspect ratio.
            Select Case Math.Max(width, height)
                Case Is <= 16
                    moIcon.Image = res.Instances.Image("search_16")
                Case Is <= 32
                    moIcon.Image = res.Instances.Image("search_32")
                Case Else
                    moIcon.Image = res.Instances.Image("search_48")
            End Select

            moIcon.SizeMode = PictureBoxSizeMode.Zoom

            moIcon.Dock = DockStyle.Right

        End If

    End Sub

    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub


    ''' <summary>
    ''' The icon starts at the width of the 16-pixel image and docked right. Theme handlers are
    ''' attached only when a custom theme is active.
    ''' </summary>
    Public Sub New()

        Me.DoubleBuffered = True
        Me.AutoSize = False
        Me.Margin = New System.Windows.Forms.Padding(0)
        moIcon = New ucMimevelPictureBox()
        moIcon.Image = res.Instances.Image("search_16")
        moIcon.Width = moIcon.Image.Width
        moIcon.Dock = DockStyle.Right
        moIcon.Visible = True
        moIcon.SizeMode = PictureBoxSizeMode.Zoom
        ' don't change style if dark theme is installed
        If Not clTheme.IsSystemTheme Then
            clTheme.Current.AddEventHandlers(Me)
        End If

        Me.Controls.Add(moIcon)

    End Sub

    Protected Overrides Sub DestroyHandle()


        MyBase.DestroyHandle()
    End Sub

    ''' <summary>
    ''' A requested window height of exactly 29 is created as 22. Other heights pass through
    ''' unchanged.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            If cp.Height = 29 Then cp.Height = 22
            Return cp
        End Get
    End Property


    ''' <summary>
    ''' Looks only at the selected key. Text that never resolved to a key counts as empty, unless
    ''' AllowUnknownValue stored it as the key.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(mstrSelectedKey)
        End Get
    End Property


    ''' <summary>
    ''' Raises Change once, forced, for a key that came from a default, so listeners see it after
    ''' the form is filled. The field is cleared directly, so the HotTrack colour stays.
    ''' </summary>
    Public Sub OnPostFill()
        If mbInitializedWithDefaultValue Then
            mbInitializedWithDefaultValue = False
            OnSelectedKeyChanged(Me, EventArgs.Empty, True)
        End If
    End Sub

    ''' <summary>
    ''' The static locals keep the last raise time and key for this instance. A raise happens when
    ''' 500 ms have passed, the key differs, or it is forced. Example: key "5" raised at 0 ms and
    ''' "5" again at 200 ms is suppressed, while at 600 ms it is raised again.
    ''' </summary>
    Protected Overridable Sub OnSelectedKeyChanged(sender As Object, e As EventArgs, Optional bForceEventRaise As Boolean = False)
        Static dtLastChange As Date = Now
        Static strLastKey As String = String.Empty

        ' if the selection is actually changed, then raise event. ignore last key in case of holding down arrow keys for fast selection
        If (Now - dtLastChange).TotalMilliseconds >= 500 OrElse strLastKey <> SelectedKey OrElse bForceEventRaise Then
            dtLastChange = Now
            strLastKey = SelectedKey
            RaiseEvent Change(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no query table or no key. Otherwise it builds a ready row
    ''' identifier for the key and the owner from GetDefaultOwner. For table id "21" with no owner
    ''' found, the key itself is used as the owner.
    ''' </summary>
    Public ReadOnly Property SelectedRow As clRowData
        Get
            If DataQuery Is Nothing OrElse DataQuery.From.Table Is Nothing Then
                Return Nothing
            End If
            Dim oTable As mdFieldmap.TableMap.Entry = DataQuery.From.Table
            If SelectedKey Is Nothing Then Return Nothing

            Dim strOwner As String = GetDefaultOwner(oTable)
            If String.IsNullOrEmpty(strOwner) AndAlso oTable.TableID = "21" Then strOwner = SelectedKey


            Dim oRi As clRowIdentifier = New clRowIdentifier(SelectedKey, strOwner, oTable)
            Dim dr As clRowData = New clRowData(oRi)
            dr.Status = clRowData.enRowStatus.enReady
            Return dr
        End Get
    End Property

    ''' <summary>
    ''' When True, an empty input clears the selection. When False, clearing falls back to
    ''' DefaultValue and then to the first row of DataQuery.
    ''' </summary>
    Public Property UnselectEnabled As Boolean

    ''' <summary>
    ''' When True, text that does not resolve to a row is kept as the key itself.
    ''' </summary>
    <DefaultValue(False)>
    Public Property AllowUnknownValue As Boolean = False


    ''' <summary>
    ''' Key looked up whenever the key would be empty and UnselectEnabled is False.
    ''' </summary>
    <DefaultValue("")>
    Public Property DefaultValue As String = ""

    ''' <summary>
    ''' When True, display text joins all looked-up columns with ", ", and parsing splits it back at
    ''' commas. When False, only the first display column is shown.
    ''' </summary>
    <DefaultValue(True)>
    Public Property ShowAllColumnsInTextbox As Boolean = True

    Private ScriptRenderer As New ScriptRendererImpl()

    ''' <summary>
    ''' The setter also recolors the text: HotTrack marks a key chosen by default, and WindowText
    ''' marks a key the user chose.
    ''' </summary>
    Private Property InitializedWithDefaultValue As Boolean
        Get
            Return mbInitializedWithDefaultValue
        End Get
        Set(value As Boolean)
            mbInitializedWithDefaultValue = value
            If value Then
                Me.ForeColor = SystemColors.HotTrack
            Else
                Me.ForeColor = SystemColors.WindowText
            End If
        End Set

    End Property

    ''' <summary>
    ''' Setting True opens the search. Setting False resolves the text exactly as on losing focus.
    ''' </summary>
    <DefaultValue(False)>
    Public Property DroppedDown As Boolean
        Get
            Return AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible
        End Get
        Set(value As Boolean)
            If value Then
                Search()
            Else
                AcceptOrCancelOnFocusLost()
            End If
        End Set
    End Property

    Function Query(strQuery As String) As KVP
        If String.IsNullOrEmpty(mSearchSQL) Then
            Return New KVP()
        End If
        Using dr As DbDataReader = DataReaderForSearch(mSearchSQL, If(strQuery, ""))
            Dim kvp As KVP = New KVP()
            If dr IsNot Nothing AndAlso dr.Read Then
                kvp.Key = mdDeEncode.Decode(MakeText(dr.GetValue(0)))
                kvp.Value = String.Empty
                For n As Integer = 1 To dr.FieldCount - 1
                    kvp.Value += mdDeEncode.Decode(MakeText(dr.GetValue(n)))
                    If ShowAllColumnsInTextbox Then
                        If n < dr.FieldCount - 1 Then
                            kvp.Value &= ", "
                        End If
                    Else
                        Return kvp
                    End If
                Next
                Return kvp
            Else
                dr?.Close()
            End If

        End Using
        Return New KVP()
    End Function


    ''' <summary>
    ''' Like Query, but it reads the first row of DataQuery without a search parameter.
    ''' </summary>
    Function QueryDefaultEntry() As KVP
        If String.IsNullOrEmpty(mDefaultSQL) Then Return New KVP()

        Using dr As DbDataReader = DataReaderForSearch(mDefaultSQL, Nothing)
            If dr.Read Then
                Dim kvp As KVP
                kvp.Key = mdDeEncode.Decode(MakeText(dr.GetValue(0)))
                kvp.Value = String.Empty
                For n As Integer = 1 To dr.FieldCount - 1
                    kvp.Value += mdDeEncode.Decode(MakeText(dr.GetValue(n)))
                    If ShowAllColumnsInTextbox Then
                        If n < dr.FieldCount - 1 Then
                            kvp.Value &= ", "
                        End If
                    Else
                        Return kvp
                    End If
                Next
                Return kvp
            End If
        End Using
        Return New KVP()
    End Function

    Friend Function QueryKeyFromValue(formattedValue As Object) As String
        If formattedValue Is Nothing Then
            Return Nothing
        End If

        Using dr As DbDataReader = DataReaderForSearch(GetQueryForAutoComplete(), mdTypes.MakeText(formattedValue))
            If dr.Read Then
                Return dr.GetString(0)
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Asks for at most two rows. It returns False as soon as a second row arrives after a
    ''' non-empty key, leaving the first key in strResult. It returns True only for exactly one row
    ''' with a non-empty key.
    ''' </summary>
    Public Function TryGetSingleResult(ByRef strResult As String) As Boolean
        strResult = String.Empty
        Using dr As DbDataReader = DataReaderForSearch(GetQueryForDefaultEntry(2), Nothing)
            While dr IsNot Nothing AndAlso dr.Read
                If IsNotEmpty(strResult) Then
                    ' find more than one, sorry
                    Return False
                End If
                strResult = mdDeEncode.Decode(MakeText(dr.GetValue(0)))
            End While
        End Using
        Return IsNotEmpty(strResult)

    End Function


    Public Shared Function DataReaderForSearch(Sql As String, strSearch As String, Optional oExecLayer As clExecLayer = Nothing) As DbDataReader
        Static dr As DbDataReader = Nothing
        Static oDb As clExecLayer = Nothing

        Dim ListA As List(Of DbParameter)

        If oExecLayer Is Nothing Then
            If oDb Is Nothing Then
                oDb = clDataEngine.GetNewDataBlock("ucSearchPopUp.DataReaderForSearch").ExecLayer
            End If
            oExecLayer = oDb
        End If
        ListA = New List(Of DbParameter)
        If Sql.Contains("@Search") Then
            ListA.Add(mdGlobals.DBLayer.NewParameter("@Search", mdDeEncode.Encode(strSearch)))
        End If

        ' A new query starts only after the previous reader is closed. Each 100 ms round aborts
        ' the running command. For an Npgsql reader, an ObjectDisposedException from reading its
        ' field count ends the wait.
        If dr IsNot Nothing Then
            While dr IsNot Nothing AndAlso Not dr.IsClosed

                ' nur für stay alive
                oExecLayer.AbortCommand()
                If TypeOf (dr) Is Npgsql.NpgsqlDataReader Then
                    Try
                        Dim i As Integer = DirectCast(dr, Npgsql.NpgsqlDataReader).VisibleFieldCount
                    Catch ex As ObjectDisposedException
                        dr = Nothing
                    End Try
                End If

                Threading.Thread.Sleep(100)
            End While
        End If

        ' Sequential access means callers must read columns in index order, as Query and
        ' QueryDefaultEntry do.
        dr = oExecLayer.ExecuteDataReader(Sql, ListA, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
        Return dr
    End Function


    ''' <summary>
    ''' A Nothing strSearch means a row was clicked, and its key is selected. Otherwise the search
    ''' reruns with a limit of 1000000 rows to list every match, then the normal limit is restored
    ''' for later searches. Focus returns to the text box either way.
    ''' </summary>
    Private Sub AutocompleteList_ItemSelected(sender As ucSearchPopUp, oRi As clRowIdentifier, strSearch As String, strAdditionalHint As String) Handles AutocompleteList.ItemSelected
        If strSearch Is Nothing Then
            ' user clicked to a suggestion => accept
            SetSelectedKeyInternal(oRi.Key, False)
        Else
            AutocompleteList.SetAutoCompleteSQL(GetQueryForAutoComplete(), 1000000, "%")
            Search()
            AutocompleteList.SetAutoCompleteSQL(GetQueryForAutoComplete(), MaxDropDownItems, "%")
        End If
        SetFocus()
    End Sub


    ''' <summary>
    ''' A Nothing suggestion clears the completion, repainting only if one was shown. Otherwise the
    ''' row's key is looked up to get the display text drawn by WM_PAINT. Lookup errors are ignored,
    ''' so typing goes on without a completion.
    ''' </summary>
    Private Sub AutocompleteList_ItemSuggested(sender As ucSearchPopUp, oRiSuggestion As clRowIdentifier) Handles AutocompleteList.ItemSuggestion
        If oRiSuggestion Is Nothing Then

            If SuggestionKey IsNot Nothing Then
                Me.Invalidate()
            End If
            SuggestionKey = Nothing
            SuggestedText = Nothing
            Exit Sub
        End If

        Try
            If Not String.IsNullOrEmpty(oRiSuggestion.Key) Then
                Dim kvp As KVP = Query(oRiSuggestion.Key)
                SuggestionKey = kvp.Key
                Dim strSuggestedText As String = kvp.Value


                SuggestedText = strSuggestedText
                Me.Invalidate()

            End If
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try

    End Sub


    Private Sub ComboBox_Validating(sender As Object, e As CancelEventArgs) Handles Me.Validating
        Me.Validate()
    End Sub

    ''' <summary>
    ''' Returns the trimmed comma-separated part at index, or the first part when index is past the
    ''' end. Text without a comma comes back unchanged. Example: "a, b, c" with index 1 gives "b",
    ''' and with index 5 gives "a".
    ''' </summary>
    Public Shared Function GetKeyFromText(text As String, Optional index As Integer = 0) As String

        If Not String.IsNullOrEmpty(text) AndAlso text.Contains(","c) Then
            Dim arr As String() = text.Split(","c)
            If arr.Length > index Then
                Return Trim(arr(index))
            Else
                Return Trim(arr(0))
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' Only the first comma part of the suggested key is used. With no suggestion, Nothing is
    ''' selected, which clears or falls back to defaults.
    ''' </summary>
    Private Sub AcceptCurrentTextBoxText()
        CloseAutoCompleteList()



        If Not String.IsNullOrEmpty(SuggestionKey) Then
            SuggestionKey = GetKeyFromText(SuggestionKey)
        End If

        SetSelectedKeyInternal(SuggestionKey, False)
        SuggestionKey = Nothing
    End Sub

    Private Sub CancelChanges()
        SetSelectedKeyInternal(mstrInitialKey, False)
    End Sub

    ''' <summary>
    ''' Also hides the shared dropdown host form, not only the list inside it.
    ''' </summary>
    Private Sub CloseAutoCompleteList()

        If AutocompleteList IsNot Nothing Then
            AutocompleteList.Visible = False
            ucPopupDropdownForm(Of ucSearchPopUp).Instance.Hide()
        End If

    End Sub

    ''' <summary>
    ''' keepInvalidValue becomes forceValue: a key that finds no row is kept and shown as text.
    ''' </summary>
    Friend Sub SetSelectedKey(strKey As String, keepInvalidValue As Boolean)
        SetSelectedKeyInternal(strKey, keepInvalidValue)
    End Sub

    ''' <summary>
    ''' Looks up the key's display text and sets the key and text together. It raises Change when
    ''' the key differs from the last reported one.
    ''' </summary>
    Private Sub SetSelectedKeyInternal(strKey As String, forceValue As Boolean)

        Dim kvp As KVP

        Try


            ' show value
            kvp = New KVP()
            ' Non-empty key: a failed lookup with forceValue keeps the key as text.
            ' AllowUnknownValue shows the key itself as text, even when the lookup found a display
            ' text. Otherwise the found key and text are used, and a failed lookup leaves key
            ' Nothing and text empty.
            If Not String.IsNullOrEmpty(strKey) Then
                kvp = Query(strKey)

                If kvp.Key Is Nothing AndAlso forceValue <> False Then
                    mstrSelectedKey = strKey
                    SetText(strKey)
                ElseIf AllowUnknownValue Then
                    mstrSelectedKey = strKey
                    SetText(strKey)
                Else
                    mstrSelectedKey = kvp.Key
                    SetText(kvp.Value)
                End If
                Me.InitializedWithDefaultValue = False

            ElseIf Me.UnselectEnabled Then
                mstrSelectedKey = Nothing
                SetText(String.Empty)
                Me.InitializedWithDefaultValue = False
            Else
                ' Empty key without UnselectEnabled: DefaultValue is tried first, then the first
                ' row of DataQuery. Either source marks the value as a default.
                If IsNotEmpty(DefaultValue) Then
                    kvp = Query(DefaultValue)
                    If kvp.Key IsNot Nothing Then
                        mstrSelectedKey = kvp.Key
                        SetText(kvp.Value)
                        Me.InitializedWithDefaultValue = True
                    End If

                Else
                    kvp = New KVP()
                End If
                If kvp.Key Is Nothing Then
                    kvp = Me.QueryDefaultEntry()
                    mstrSelectedKey = kvp.Key
                    SetText(kvp.Value)
                    If kvp.Key IsNot Nothing Then
                        Me.InitializedWithDefaultValue = True
                    End If
                End If

            End If

            ' A newly set key replaces any pending completion.
            SuggestionKey = Nothing
            SuggestedText = Nothing

        Catch ex As Exception
            Throw
        End Try

        ' raise change event
        If mstrOldKey <> mstrSelectedKey Then

            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no Change. The old key is updated after the event, and the sub-category
            ' control is told afterwards so it can refill.
            OnSelectedKeyChanged(Me, Nothing)
            mstrOldKey = mstrSelectedKey

            ' raise enabled state for subcontrol
            If mctrSubCategoryControl IsNot Nothing Then
                mctrSubCategoryControl.CategoryControl_Change(Me)
            End If

        End If
    End Sub

    ''' <summary>
    ''' A disabled control paints with the system Control color, whatever BackColor is set.
    ''' </summary>
    Function GetCurrentBackColor() As Color
        Dim theColor As Color = Me.BackColor
        If Not Me.Enabled Then
            theColor = SystemColors.Control
        End If
        Return theColor
    End Function

    Private Function GetBackColorBrush() As Brush
        Dim theColor As Color = Me.GetCurrentBackColor()

        If brushCache.ContainsKey(theColor) Then
            Return brushCache(theColor)
        End If

        Dim brush As Brush
        If theColor = SystemColors.Window Then
            brush = SystemBrushes.Window
        ElseIf theColor = SystemColors.InactiveCaption Then
            brush = SystemBrushes.InactiveCaption

        Else
            brush = New SolidBrush(theColor)
        End If

        ' add to cache
        brushCache(theColor) = brush

        Return brush
    End Function

    ''' <summary>
    ''' Skips drawing when there is no parent, no size, no icon, or the control is hidden. The
    ''' whole-window context is released only while the handle still exists, and drawing errors are
    ''' logged, not thrown.
    ''' </summary>
    Private Sub DoNcPaint()
        If Me.Parent Is Nothing OrElse Me.Width <= 0 OrElse Me.Height <= 0 OrElse Not Me.Visible OrElse moIcon Is Nothing Then Exit Sub

        Dim hDc As IntPtr = GetDCEx(Me.Handle, IntPtr.Zero, &H10000 Or &H1 Or &H2)

        Try
            Using g As Graphics = Graphics.FromHdc(hDc)
                If Not clTheme.IsSystemTheme Then
                    clTheme.Current.DrawSearchBox(g, Me)
                End If

            End Using
        Catch ex As Exception
            mdLogger.LogException("ucSearchBox.DoNcPaint", ex)
        Finally
            Try
                If Me.IsHandleCreated Then
                    ReleaseDC(Me.Handle, hDc)
                End If

            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Requires DataQuery to be set. The select list is the first field, then the owner field (or
    ''' the constant '' as dummyOwner for distinct queries), then the table id as constant "Tbl",
    ''' then the remaining fields.
    ''' </summary>
    Private Function GetQueryForAutoComplete() As String
        Dim oQry As clSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)
        Dim oFieldList As clSQLQueryNew.clFieldList = New clSQLQueryNew.clFieldList()
        Dim Filter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(eAgentur.WHERE_CLAUSE_LOGIC.LOGIC_OR)


        Dim oFirst As mdFieldmap.FieldMap.Entry = TryCast(DataQuery.Fields(0), mdFieldmap.FieldMap.Entry)
        Dim oLast As mdFieldmap.FieldMap.Entry = TryCast(DataQuery.Fields(DataQuery.Fields.Count - 1), mdFieldmap.FieldMap.Entry)
        Dim strIgnoreTableID As String = ""
        If oFirst IsNot Nothing AndAlso oLast IsNot Nothing Then
            ' When the last field comes from another table than the first, that table's fields are
            ' left out of the search condition.
            If oFirst.Table.TableID <> oLast.Table.TableID Then strIgnoreTableID = oLast.Table.TableID
        End If


        ' baue Suchbedingung nur aus der ersten Tabelle
        For Each fld In DataQuery.Fields
            If TypeOf (fld) Is mdFieldmap.FieldMap.Entry Then


                Dim fieldEntry As mdFieldmap.FieldMap.Entry = DirectCast(fld, mdFieldmap.FieldMap.Entry)
                ' Every other field gets LIKE @Search, joined with OR. Example: fields [T1.a,
                ' T1.b, T2.c] search a and b only, while all three are still selected.
                If fieldEntry.Table.TableID <> strIgnoreTableID Then
                    Filter.Parts.Add(New clSQLQueryNew.clConditionWithParameter(fieldEntry, "Search", enClause_Operator.Clause_Like))
                End If
            End If

            oFieldList.Add(fld)
            If oFieldList.Count = 1 Then
                If DataQuery.Distinct Then
                    oFieldList.Add(New clSQLQueryNew.clConstantField("''", "dummyOwner"))
                Else
                    oFieldList.Add(DataQuery.From.Table.OwnerField)
                End If
                oFieldList.Add(New clSQLQueryNew.clConstantField("'" & DataQuery.From.Table.TableID & "'", "Tbl"))
            End If
        Next

        ' only 10 entries should be shown
        oQry.MaxRecords = 10
        ' set key
        oQry.Fields.AddRange(oFieldList)
        oQry.Distinct = DataQuery.Distinct

        ' DataQuery's own conditions come first and the OR filter is added as one more part. Sort
        ' and Distinct are copied.
        oQry.Where.Parts.AddRange(DataQuery.Where.Parts)
        oQry.Where.Parts.Add(Filter)
        oQry.Sort = DataQuery.Sort

        ' required for supermandat handling
        Return oQry.GetSQLEx(enSqlFlags.WithNoLock)
    End Function

    Private Function GetQueryForSelect(currentKey As String) As String
        Dim oSQL As clSQLQueryNew
        Dim Cond As clSQLQueryNew.clCondition
        oSQL = New clSQLQueryNew(enSqlFlags.None)

        If DataQuery IsNot Nothing Then
            ' replace fields
            oSQL.Fields.AddRange(DataQuery.Fields)
            oSQL.Distinct = DataQuery.Distinct

            If Not String.IsNullOrEmpty(currentKey) Then
                Cond = New clSQLQueryNew.clCondition(New clRowData.clFieldData(DirectCast(oSQL.Fields(0), mdFieldmap.FieldMap.Entry), currentKey), enClause_Operator.Clause_Equals)
                Dim CondComplex As clSQLQueryNew.clConditionComplex = New clSQLQueryNew.clConditionComplex(DataQuery.Where.GetSQL())
                oSQL.Where.Parts.Add(New clSQLQueryNew.clFilter(eAgentur.WHERE_CLAUSE_LOGIC.LOGIC_OR, CondComplex, Cond))

            Else
                ' add filter111211
                oSQL.Where.Parts.AddRange(DataQuery.Where.Parts)
            End If


            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionWithParameter(DirectCast(oSQL.Fields(0), mdFieldmap.FieldMap.Entry), "Search", enClause_Operator.Clause_Equals))
            Return oSQL.GetSQLEx(enSqlFlags.WithNoLock)
        Else
            Return Nothing
        End If

    End Function

    Private Function GetQueryForDefaultEntry(Optional nMaxRecords As Integer = 1) As String
        Dim oSQL As clSQLQueryNew
        oSQL = New clSQLQueryNew(enSqlFlags.None)
        oSQL.Fields.AddRange(DataQuery.Fields)
        ' add filter111211
        oSQL.Where.Parts.AddRange(DataQuery.Where.Parts)
        oSQL.MaxRecords = nMaxRecords
        Return oSQL.GetSQL()
    End Function

    ''' <summary>
    ''' A Nothing query is ignored. With a "lookup" tag, one field is removed from table "73"
    ''' queries before use. The removal changes the passed query object itself.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Property DataQuery As clSQLQueryNew
        Get
            Return mAutoCompleteSQL
        End Get
        Set(value As clSQLQueryNew)
            If value Is Nothing Then
                Exit Property
            End If


            If Me.Extension.TagHandler.Collection.ContainsKey("lookup") Then
                If value.From?.Table?.TableID = "73" AndAlso value.Fields.Contains(FieldMap("73804")) Then
                    value.Fields.Remove(FieldMap("73804"))
                End If
            End If

            ' close suggestionbox
            If AutocompleteList IsNot Nothing AndAlso AutocompleteList.Visible Then
                AutocompleteList.Visible = False
                ucPopupDropdownForm(Of ucSearchPopUp).Instance.Hide()
            End If
            AutocompleteList = Nothing

            mAutoCompleteSQL = value

            Me.GroupByField = value.Fields.Tables.Count > 1
            mSearchSQL = GetQueryForSelect(Nothing)
            mDefaultSQL = GetQueryForDefaultEntry(1)
        End Set
    End Property

    ''' <summary>
    ''' True while the current key differs from the last reported one. Nothing and "" count as
    ''' equal.
    ''' </summary>
    <Browsable(False)>
    ReadOnly Property Changed As Boolean
        Get
            Return mstrOldKey <> mstrSelectedKey
        End Get
    End Property

    ''' <summary>
    ''' Setting old and initial key to the value first stops SetSelectedKeyInternal from raising
    ''' Change for this key. Change is raised once here if the key differs. If the key fails its
    ''' lookup, the internal call raises for Nothing, and this raise is then suppressed by the 500
    ''' ms same-key rule.
    ''' </summary>
    <Browsable(False)>
    Property SelectedKey As String
        Get
            Return mstrSelectedKey
        End Get
        Set(value As String)
            Dim bKeyChanged As Boolean

            ' only trigger onSelectedKeyChanged, if the key is changed
            bKeyChanged = mstrSelectedKey <> value

            mstrInitialKey = value
            mstrOldKey = value
            SetSelectedKeyInternal(value, False)

            If bKeyChanged Then
                OnSelectedKeyChanged(Me, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Owner types other than product, mandator and mandant use the table's default owner. For
    ''' those three, the owner comes from a "999" field in DataQuery's first row when the query
    ''' selects one. Otherwise it comes from the distinct owner list.
    ''' </summary>
    Private Function GetDefaultOwner(Table As mdFieldmap.TableMap.Entry) As String

        If Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandant Then
            Return Table.DefaultOwner
        End If

        ' check for owning table
        Using oDb As clDataBlockPool.Lease = clDataBlockPool.Acquire("ucSearchBox")


            ' check for owning table, might be known tot he user, no supermandat needed
            If DataQuery.Fields.Find(Function(x)
                                         If TypeOf (x) Is mdFieldmap.FieldMap.Entry Then
                                             Return CType(x, mdFieldmap.FieldMap.Entry).FieldID = Table.TableID & "999"
                                         End If
                                         Return (x.ToString() = Table.TableID & "999")
                                     End Function) IsNot Nothing AndAlso mDefaultSQL IsNot Nothing Then
                Using dr As DbDataReader = DataReaderForSearch(mDefaultSQL, Nothing)
                    If dr.Read Then
                        Return dr.GetString(dr.GetOrdinal(oDb.DataBlock.FieldMap(Table.TableID & "999").RealFieldName))
                    End If
                End Using
                Return Nothing
            End If

            Dim strSql As String
            Select Case Table.OwnerType
                Case mdFieldmap.enOwnerType.enOwnerMandant
                    strSql = "SELECT DISTINCT MN_ID FROM Agentur_MN_Mandanten"
                Case mdFieldmap.enOwnerType.enOwnerMandator
                    strSql = "Select DISTINCT MO_ID FROM Agentur_MO_Mandator"
                Case mdFieldmap.enOwnerType.enOwnerProdukt
                    strSql = "SELECT DISTINCT PR_Owner FROM Agentur_PR_Produkte"
                Case Else
                    mdTracer.TraceWarn($"ucSearchBox: Invalid Owner Type {Table.OwnerType}")
                    Return Nothing
            End Select

            Dim oEng As clDataEngine = oDb.DataBlock.GetDataEngine
            Dim bNoData As Boolean = False
            Dim Arr As Object(,) = oEng.GetListFromQuery(strSql, False, bNoData, Nothing, True, -1)
            ' An upper bound of 0 in the first dimension means exactly one owner row. Several
            ' owners or none give Nothing and a warning.
            If UBound(Arr) = 0 Then
                Return MakeText(Arr(0, 0))
            Else
                mdTracer.TraceWarn("ucSearchBox: need exactly one owner")
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Hidden from designer serialization, so the HotTrack color set for defaults is not stored
    ''' with the form.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overloads Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
        End Set
    End Property


    ''' <summary>
    ''' Setting Nothing disposes the icon control. Any other type creates it on first use, left of
    ''' the text box and hidden until a validation fails. Setting the current type again does
    ''' nothing.
    ''' </summary>
    Public Property ValidatorType As clControlValidatorType Implements ICustomFormValidatingControl.ValidatorType
        Get
            If moValidatorControl Is Nothing Then
                Return Nothing
            Else
                Return moValidatorControl.ValidatorType
            End If
        End Get
        Set(value As clControlValidatorType)

            If Me.ValidatorType = value Then Exit Property

            Select Case value
                Case Nothing
                    If moValidatorControl IsNot Nothing Then
                        moValidatorControl.Dispose()
                        moValidatorControl = Nothing
                    End If
                Case Else
                    If moValidatorControl Is Nothing Then

                        ' Create a New Form to display the error icon.
                        moValidatorControl = New ucCustomFormValidationResult()
                        UpdateValidationErrorIconPosition()

                        moValidatorControl.Visible = False
                    End If
                    moValidatorControl.ValidatorType = value
            End Select

        End Set
    End Property

    Private moValidatorControl As ucCustomFormValidationResult = Nothing
    Private mstrValidatorRegEx As String

    Private mstrValidatorErrorMessage As String


    Public Property ValidatorRegEx As String Implements ICustomFormValidatingControl.ValidatorRegEx
        Get
            Return mstrValidatorRegEx
        End Get
        Set(value As String)
            mstrValidatorRegEx = value
        End Set
    End Property

    Public Property ValidatorErrorMessage As String Implements ICustomFormValidatingControl.ValidatorErrorMessage
        Get
            Return mstrValidatorErrorMessage
        End Get
        Set(value As String)
            mstrValidatorErrorMessage = value
        End Set
    End Property


    Public Property ValidationErrorPreventsSave As mdTypes.enOnOffDefault = mdTypes.enOnOffDefault.Default Implements ICustomFormValidatingControl.ValidationErrorPreventsSave


    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.Change
        Me.Validate()
    End Sub

    Overloads Sub Validate() Implements ICustomFormValidatingControl.Validate
        Me.Validate(True)
    End Sub

    ''' <summary>
    ''' Custom-script validation lets ValidateControlData handlers fill the result. Other types
    ''' check the text against the regex and message. A passing result removes the icon from the
    ''' parent's controls, and a failing one repositions it and adds it. A parent is required once a
    ''' validator exists.
    ''' </summary>
    Overloads Sub Validate(lostFocus As Boolean)

        If moValidatorControl Is Nothing Then Exit Sub

        ' call custom script method
        If Me.ValidatorType = clControlValidatorType.enCustomScript Then
            RaiseEvent ValidateControlData(Me, moValidatorControl.ValidationResult)
        Else
            moValidatorControl.ValidatorRegEx = mstrValidatorRegEx
            moValidatorControl.ValidatorErrorMessage = mstrValidatorErrorMessage
            moValidatorControl.Validate(Me)
        End If

        If moValidatorControl.ValidationResult.Result = clControlValidatorResult.enValidationResult.enOK Then
            moValidatorControl.Hide()
            If Me.Parent.Controls.Contains(moValidatorControl) Then
                Me.Parent.Controls.Remove(moValidatorControl)
            End If
        Else
            UpdateValidationErrorIconPosition()
            moValidatorControl.Visible = True
            If Not Me.Parent.Controls.Contains(moValidatorControl) Then
                Me.Parent.Controls.Add(moValidatorControl)
            End If
        End If

    End Sub

    Private Sub UpdateValidationErrorIconPosition()
        ' Places the icon's right edge on the control's left edge, one pixel below its top.
        moValidatorControl.Location = New Point(Me.Left - moValidatorControl.Width, Me.Top + 1)
    End Sub

    ''' <summary>
    ''' Revalidates first. It returns Nothing for a passing or unchecked result, or when the tag has
    ''' no "set" entry. When the "set" entry names a known field, the field's friendly header is
    ''' prefixed. Example: header "Name" gives "Name: message".
    ''' </summary>
    Public Function GetValidationError() As String Implements ICustomFormValidatingControl.GetValidationError
        Validate()

        If moValidatorControl Is Nothing OrElse moValidatorControl.ValidationResult Is Nothing OrElse moValidatorControl.ValidationResult.Result.IsAnyOf(clControlValidatorResult.enValidationResult.enOK, clControlValidatorResult.enValidationResult.enNotChecked) Then
            Return Nothing
        End If
        Dim strMsg As String = moValidatorControl.ValidationResult.Message


        'return text for translation
        Dim strTag As String = If(Me.Extension.TagHandler.Item("set"), Nothing)

        If mdTools.IsEmpty(strTag) Then
            Return Nothing
        End If


        If FieldMap.ContainsKey(strTag) Then
            strMsg = FieldMap(strTag).FriendlyHeader & ": " & strMsg
        End If

        Return strMsg

    End Function

    Public ReadOnly Property Icon As PictureBox
        Get
            Return moIcon
        End Get
    End Property

    ''' <summary>
    ''' Hosts a ucSearchBox in a ToolStrip or StatusStrip. It passes on the box's Change event and
    ''' enables unselecting, so the toolbar field can be emptied.
    ''' </summary>
    <System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip Or System.Windows.Forms.Design.ToolStripItemDesignerAvailability.StatusStrip)>
    Public Class ucSearchBoxForToolbar
        Inherits ucToolStripItemContainer

        Public SearchBox As ucSearchBox
        Private mnCurrentScaleFactor As Single = 1

        Public Sub New()
            MyBase.New(New ucSearchBox())
            Me.AutoSize = False
            Me.Padding = New Padding(0, 0, 3, 0)
            Me.SearchBox = MyBase.Control
            Me.SearchBox.UnselectEnabled = True
            AddHandler Me.SearchBox.Change, Sub(eventSender, eventArgs) Me.RaiseEventChange(eventSender, eventArgs)
        End Sub

        ''' <summary>
        ''' Rescales the box when the owner's DPI, relative to 96, changes by more than 1%. It
        ''' passes the ratio to the previous factor because ScaleControl scales relative to its last
        ''' call. Example: 96 to 144 DPI passes 1.5, and 144 to 192 DPI then passes 2/1.5, about
        ''' 1.33.
        ''' </summary>
        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            Dim nx As Single = MyBase.Owner.DeviceDpi / 96
            If Math.Abs(nx - mnCurrentScaleFactor) / mnCurrentScaleFactor > 0.01 Then
                CType(MyBase.Control, ucSearchBox).ScaleControl(New SizeF(nx / mnCurrentScaleFactor, nx / mnCurrentScaleFactor), BoundsSpecified.All)
                mnCurrentScaleFactor = nx
            End If
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
        End Sub

        Public Property Checked As Boolean = False

        ''' <summary>
        ''' Tag and Data are read from and written to the hosted search box, so tag entries such as
        ''' "filter" reach it.
        ''' </summary>
        Public Overloads Property Tag As Object
            Get
                Return Me.SearchBox.Tag
            End Get
            Set(value As Object)
                Me.SearchBox.Tag = value
            End Set
        End Property

        Public Overrides Property Data As Object
            Get
                Return SearchBox.Data
            End Get
            Set(value As Object)
                SearchBox.Data = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Runs a method once after a delay on the UI thread, using a WinForms timer, and then disposes
    ''' itself.
    ''' </summary>
    Public Class DeferredAction
        Implements IDisposable

        Private timer As New Timer

        Private _method As System.Windows.Forms.MethodInvoker
        Private disposedValue As Boolean

        Public Sub New(method As System.Windows.Forms.MethodInvoker, ms As Integer)
            Me.timer.Interval = ms
            _method = method
            AddHandler timer.Tick, AddressOf Me.timer_fired
            timer.Start()
        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    Me.timer.Dispose()
                    Me.timer = Nothing
                End If


            End If
            Me.disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Starts a 500 ms deferred call. No reference is returned, so the caller cannot cancel it.
        ''' </summary>
        Public Shared Sub Start(method As System.Windows.Forms.MethodInvoker)
            Dim d As New DeferredAction(method, 500)
        End Sub

        ''' <summary>
        ''' The timer stops before the method runs, so the method is called once even if it takes
        ''' long or pumps messages. Dispose follows.
        ''' </summary>
        Private Sub timer_fired(ByVal sender As Object, ByVal e As EventArgs)
            Me.timer.Stop()
            _method.Invoke()
            Me.Dispose()
        End Sub


    End Class

End Class
