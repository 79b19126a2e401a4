' A text box for custom forms that converts text between stored, edit and output forms through an
' optional FormatProvider and validates it with an icon and balloon tooltip. In multiline mode it
' also shows optional in-box buttons for a pop-out editor, a stamp and a copy. Typing restarts a
' timer whose tick runs a quiet validation, and leaving the field runs a full validation that also
' reformats the text. Every verdict lands in the shared moValidationResult, which then drives the
' icon image, ToolTipIcon and ToolTipText. Under a custom theme outside performance mode, WndProc
' takes over non-client sizing and painting so the themed frame and validation icon sit outside
' the text area. A nested ToolStrip item hosts an instance for toolbars.
Option Strict On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports eAgentur.Net.Tools.COMInterfaces
Imports mimevel.res

Public Class ucCustomFormTextBox
  Inherits ucCustomFormWindowlessTextBox
  Implements ICustomFormControl
  Implements ICustomFormValidatingControl

  ''' <summary>
  ''' Raised only by Validate when ValidatorType is enCustomScript. Handlers write their verdict
  ''' into the ByRef result, which is the control's own moValidationResult, so whatever they assign
  ''' is what the icon and GetValidationError later read.
  ''' </summary>
  Public Event ValidateControlData(ByVal sender As Object, ByRef result As clControlValidatorResult)


  ''' <summary>
  ''' Message bound to the validation icon and balloon; Validate sets it from the result message, or
  ''' to Nothing when that message is empty.
  ''' </summary>
  Public ToolTipText As String
  Public ToolTipIcon As ToolTipIcon

  ''' <summary>
  ''' Backs ICustomFormControl.Extension; ControlName reads and writes its Name, the format provider
  ''' is built against it, and GetValidationError reads the "set" tag through it.
  ''' </summary>
  Private moExtension As New clCustomFormControlExtension(Me)
  ''' <summary>
  ''' These three flags are read by SetSpecialButtonsPosition and only have a visible effect while
  ''' Multiline is True.
  ''' </summary>
  Private mbShowStamper As Boolean = True
  Private mbShowPopOut As Boolean = True
  Private mbCopy As Boolean = False

  ''' <summary>
  ''' Buttons are created lazily by their Set...Position methods and set back to Nothing when their
  ''' flag is turned off, so showing one again builds a fresh instance.
  ''' </summary>
  Private WithEvents moPopOutButton As ucCustomFormPictureButton = Nothing
  Private WithEvents moStamperButton As ucCustomFormPictureButton = Nothing
  Private WithEvents moCopyButton As ucCustomFormPictureButton = Nothing
  Private mbAlwaysReadOnly As Boolean
  ''' <summary>
  ''' Background pushed onto the three buttons during non-client painting and by ChangeButtonColor;
  ''' SetIconBackgroundColor chooses it from Enabled, ReadOnly and bHover.
  ''' </summary>
  Private IconBackgroundColor As System.Drawing.Color = SystemColors.Window
  ''' <summary>
  ''' Hover state read by SetIconBackgroundColor to pick the hover color for an enabled, editable
  ''' box.
  ''' </summary>
  Public bHover As Boolean = False

  ''' <summary>
  ''' Window message numbers compared against m.Msg in WndProc.
  ''' </summary>
  Private Const WM_NCPAINT As Integer = &H85
  Private Const WM_NCCALCSIZE As Integer = &H83
  Private Const WM_NCMOUSEMOVE As Integer = &HA0
  Private Const WM_NCHITTEST As Integer = &H84
  Private Const WM_MOUSEMOVE As Integer = &H200
  Private Const WM_DRAWITEM As Integer = &H2B
  Private Const WM_LBUTTONDOWN As Integer = &H201
  Private Const WM_LBUTTONUP As Integer = &H202
  Private Const WM_LBUTTONDBLCLK As Integer = &H203
  Private Const WM_RBUTTONDOWN As Integer = &H204
  Private Const WM_RBUTTONUP As Integer = &H205
  Private Const WM_KEYDOWN As Integer = &H100
  Private Const WM_KEYUP As Integer = &H101
  Private Const HTMENU As Integer = 5

#Region " Constructor "
  Public Sub New()
    MyBase.New()
    ' The theme hookup below only runs under a custom theme outside performance mode; under the
    ' system theme IconBackgroundColor keeps its SystemColors.Window default.
    Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    Me.DoubleBuffered = True
    Me.DoubleBuffered = True

    ' Theme aktualisieren (Add Me)! Noch nicht verdrahtete Events aufzählen (Create Events)! 
    If Not clTheme.IsSystemTheme AndAlso
      Not clMimevel2023Theme.PerformanceMode Then
      clTheme.Current.AddEventHandlers(Me)
      SetIconBackgroundColor()
    End If
  End Sub

  ''' <summary>
  ''' Assigning a non-empty pattern builds a new clFormatProvider bound to Extension. If that
  ''' constructor throws, the exception is logged with the control's Tag and the previous provider
  ''' stays in place. An empty value drops the provider, after which the getter returns an empty
  ''' string.
  ''' </summary>
  <DefaultValue("")>
  Public Property Format As String
    Get
      If FormatProvider Is Nothing Then
        Return String.Empty
      Else
        Return FormatProvider.Format
      End If
    End Get
    Set(value As String)
      If IsNotEmpty(value) Then
        Try
          FormatProvider = New clFormatProvider(value, Extension)
        Catch ex As Exception
          LogException("ucCustomFormTextBox error in TextBox with tag " & MakeText(Me.Tag), ex)
        End Try
      Else
        FormatProvider = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' Shadows the inherited default so ResetBackColor restores the style sheet color rather than the
  ''' system default.
  ''' </summary>
  Public Shared Shadows ReadOnly Property DefaultBackColor As System.Drawing.Color
    Get
      Return clStyleSheet.BackColor
    End Get
  End Property

  <DefaultValue(CType(Nothing, String))>
  Public Property FormatProvider As clFormatProvider

  ''' <summary>
  ''' Buttons only exist in multiline mode, so every switch re-runs the layout; switching to
  ''' single-line removes them from Controls.
  ''' </summary>
  Public Overrides Property Multiline As Boolean
    Get
      Return MyBase.Multiline
    End Get
    Set(value As Boolean)
      MyBase.Multiline = value
      SetSpecialButtonsPosition()
    End Set
  End Property

  ''' <summary>
  ''' Designer serialization hook: IconColor is written to designer code only when it differs from
  ''' SystemColors.Window.
  ''' </summary>
  Private Function ShouldSerializeIconColor() As Boolean
    Return IconBackgroundColor <> SystemColors.Window
  End Function

  Public Property IconColor As System.Drawing.Color
    Get
      Return Me.IconBackgroundColor
    End Get
    Set(value As System.Drawing.Color)
      Me.IconBackgroundColor = value
    End Set
  End Property

  ''' <summary>
  ''' Under a custom theme outside performance mode the theme styles the control and the method
  ''' returns early, so the base OnCreateControl is only reached under the system theme or in
  ''' performance mode.
  ''' </summary>
  Protected Overrides Sub OnCreateControl()

    ' Theme aktualisieren mit Add (Me)! Die in der Theme noch nicht verdrahteten Events hier zur Verdrahtung eintragen (Create Events)! 
    If Not clTheme.IsSystemTheme AndAlso
      Not clMimevel2023Theme.PerformanceMode Then
      clTheme.Current.StyleControl(Me)
      Return
    End If

    MyBase.OnCreateControl()
  End Sub

  ''' <summary>
  ''' Checks run in order, so read-only wins over hover: an enabled, read-only, hovered box gets
  ''' ReadOnlyColor, and any disabled box gets DisabledColor whatever its ReadOnly value. Only the
  ''' field is set here; the buttons pick it up on the next non-client paint or through
  ''' ChangeButtonColor.
  ''' </summary>
  Private Sub SetIconBackgroundColor()
    If Me.Enabled AndAlso Me.ReadOnly Then
      IconBackgroundColor = clMimevel2023Theme.ReadOnlyColor

    ElseIf Me.Enabled AndAlso Not Me.ReadOnly AndAlso bHover Then
      IconBackgroundColor = clMimevel2023Theme.HoverColor

    ElseIf Not Me.Enabled Then
      IconBackgroundColor = clMimevel2023Theme.DisabledColor

    Else
      IconBackgroundColor = SystemColors.Window
    End If
  End Sub

  Private Sub ReadOnly_Changed(sender As Object, e As EventArgs) Handles Me.ReadOnlyChanged
    ' Under the system theme the button background stays at the Window color, so the state-driven
    ' colors are not recomputed.
    If clTheme.IsSystemTheme Then Return
    Me.SetIconBackgroundColor()
  End Sub

  Protected Overrides Sub OnEnabledChanged(e As EventArgs)
    MyBase.OnEnabledChanged(e)
    If clTheme.IsSystemTheme Then Return
    Me.SetIconBackgroundColor()
  End Sub

  <DefaultValue(True)>
  Public Property ShowStamper() As Boolean
    Get
      Return mbShowStamper
    End Get
    Set(ByVal Value As Boolean)
      mbShowStamper = Value
      Call SetSpecialButtonsPosition()
    End Set
  End Property

  <DefaultValue(True)>
  Public Property ShowPopOut() As Boolean
    Get
      Return mbShowPopOut
    End Get
    Set(ByVal Value As Boolean)
      mbShowPopOut = Value
      Call SetSpecialButtonsPosition()
    End Set
  End Property

  <DefaultValue(False)>
  Public Property ShowCopy() As Boolean
    Get
      Return mbCopy
    End Get
    Set(ByVal Value As Boolean)
      mbCopy = Value
      Call SetSpecialButtonsPosition()
    End Set
  End Property

  ''' <summary>
  ''' Hidden from designer serialization, so a value set in the designer is not written to designer
  ''' code.
  ''' </summary>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public Property AlwaysReadOnly As Boolean
    Get
      Return mbAlwaysReadOnly
    End Get
    Set(ByVal value As Boolean)
      mbAlwaysReadOnly = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Held by ScaleControl so the Resize events raised during base scaling do not place buttons
  ''' against intermediate sizes; the layout then runs once with the final size.
  ''' </summary>
  Private moLockResizeEvent As New clAutoLock

  ''' <summary>
  ''' Runs on every Resize and whenever Multiline, a Show... flag or the parent's visibility
  ''' changes. In multiline mode the pop-out, stamper and copy buttons are handled in that order,
  ''' because the copy button's position subtracts the widths of whichever other buttons exist at
  ''' that moment. In single-line mode the buttons are only removed from Controls and the instances
  ''' are kept, so turning Multiline back on re-adds the same objects.
  ''' </summary>
  Private Sub SetSpecialButtonsPosition() Handles Me.Resize
    If moLockResizeEvent.IsLocked Then Exit Sub
    If Multiline Then
      If ShowPopOut Then
        SetPopOutButtonPosition()
      Else
        Controls.Remove(moPopOutButton)
        moPopOutButton = Nothing
      End If
      If ShowStamper Then
        SetStamperButtonPosition()
      Else
        Controls.Remove(moStamperButton)
        moStamperButton = Nothing
      End If

      If ShowCopy Then
        SetCopyButtonPosition()
      Else
        Controls.Remove(moCopyButton)
        moCopyButton = Nothing
      End If

      ' The stamp button edits the text, so it is disabled while the box is read-only; this is
      ' re-evaluated on each layout run, not when ReadOnly itself changes.
      If moStamperButton IsNot Nothing Then
        If Me.ReadOnly Then
          moStamperButton.Enabled = False
        Else
          moStamperButton.Enabled = True
        End If
      End If

    Else
      If moPopOutButton IsNot Nothing Then Controls.Remove(moPopOutButton)
      If moStamperButton IsNot Nothing Then Controls.Remove(moStamperButton)
      If moCopyButton IsNot Nothing Then Controls.Remove(moCopyButton)
    End If
  End Sub

  ''' <summary>
  ''' Places the pop-out button in the bottom-right corner inside the border and scroll bars. For
  ''' example, with a width of 300, a FixedSingle border of 1 and a vertical scroll bar of 17, x =
  ''' 300 - 22 - 2 - 1 - 17 = 258; with a height of 100 and no horizontal bar, y = 100 - 22 - 1 - 1
  ''' = 76. SuspendLayout and ResumeLayout(True) bracket the creation and the move so they cost one
  ''' layout pass.
  ''' </summary>
  Private Sub SetPopOutButtonPosition()
    SuspendLayout()
    If moPopOutButton Is Nothing Then
      moPopOutButton = New ucCustomFormPictureButton
      moPopOutButton.Picture = "filter,16"

      moPopOutButton.Size = New Size(22, 22)
      moPopOutButton.Cursor = Cursors.Default
      moPopOutButton.Name = "moPopOutButton"
      moPopOutButton.Tag = "TextBoxButton"
      Controls.Add(moPopOutButton)

      AddHandler moPopOutButton.Click, Sub() OpenTextBoxDialog()
    End If

    Dim iXPos As Integer = Size.Width - moPopOutButton.Size.Width - 2
    If BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
      iXPos -= SystemInformation.Border3DSize.Width
    End If
    If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
      iXPos -= SystemInformation.BorderSize.Width
    End If
    If ScrollBars = Windows.Forms.ScrollBars.Vertical OrElse ScrollBars = Windows.Forms.ScrollBars.Both Then
      iXPos -= SystemInformation.VerticalScrollBarWidth
    End If

    Dim iYPos As Integer = Size.Height - moPopOutButton.Size.Height - 1
    If BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
      iYPos -= SystemInformation.Border3DSize.Height
    End If
    If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
      iYPos -= SystemInformation.BorderSize.Height
    End If
    If ScrollBars = Windows.Forms.ScrollBars.Horizontal OrElse ScrollBars = Windows.Forms.ScrollBars.Both Then
      iYPos -= SystemInformation.HorizontalScrollBarHeight
    End If

    moPopOutButton.Location = New Point(iXPos, iYPos)
    ResumeLayout(True)
  End Sub

  ''' <summary>
  ''' Places the copy button left of the pop-out and stamper buttons by subtracting their widths
  ''' when they exist. With both present, a width of 300 and no border or scroll bars, x = 300 - 22
  ''' - 2 - 22 - 22 = 232.
  ''' </summary>
  Private Sub SetCopyButtonPosition()
    SuspendLayout()
    If moCopyButton Is Nothing Then
      moCopyButton = New ucCustomFormPictureButton
      moCopyButton.Picture = "copy,16"

      moCopyButton.Size = New Size(22, 22)
      moCopyButton.Cursor = Cursors.Default
      moCopyButton.Name = "moCopyButton"
      moCopyButton.Tag = "TextBoxButton"
      Controls.Add(moCopyButton)

      AddHandler moCopyButton.Click, Sub() CopyToClipboard()
    End If

    Dim iXPos As Integer = Size.Width - moCopyButton.Width - 2
    If moPopOutButton IsNot Nothing Then iXPos -= moPopOutButton.Size.Width
    If moStamperButton IsNot Nothing Then iXPos -= moStamperButton.Width
    If BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
      iXPos -= SystemInformation.Border3DSize.Width
    End If
    If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
      iXPos -= SystemInformation.BorderSize.Width
    End If
    If ScrollBars = Windows.Forms.ScrollBars.Vertical OrElse ScrollBars = Windows.Forms.ScrollBars.Both Then
      iXPos -= SystemInformation.VerticalScrollBarWidth
    End If

    Dim iYPos As Integer = Size.Height - moCopyButton.Size.Height - 1
    If BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
      iYPos -= SystemInformation.Border3DSize.Height
    End If
    If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
      iYPos -= SystemInformation.BorderSize.Height
    End If
    If ScrollBars = Windows.Forms.ScrollBars.Horizontal OrElse ScrollBars = Windows.Forms.ScrollBars.Both Then
      iYPos -= SystemInformation.HorizontalScrollBarHeight
    End If

    moCopyButton.Location = New Point(iXPos, iYPos)
    ResumeLayout(True)
  End Sub

  ''' <summary>
  ''' Scales under the resize lock, then lays out the buttons once against the scaled size.
  ''' </summary>
  Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
    Using moLockResizeEvent.Lock()
      MyBase.ScaleControl(factor, specified)
    End Using
    SetSpecialButtonsPosition()
  End Sub

  Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
    MyBase.SetBoundsCore(x, y, width, height, specified)
  End Sub

  ''' <summary>
  ''' Re-runs the button layout when the parent is shown or hidden, so the buttons are placed
  ''' against the size in effect at that time.
  ''' </summary>
  Protected Overrides Sub OnParentVisibleChanged(e As EventArgs)
    MyBase.OnParentVisibleChanged(e)
    SetSpecialButtonsPosition()
  End Sub

  ''' <summary>
  ''' The stamper x subtracts the button width twice when the pop-out is shown and only once when it
  ''' is not. At a width of 300 with no border or scroll bars this gives 300 - 22 - 22 - 1 = 255, or
  ''' 277 without the pop-out. Under a custom theme it moves one pixel further left.
  ''' </summary>
  Private Sub SetStamperButtonPosition()
    SuspendLayout()
    If moStamperButton Is Nothing Then
      moStamperButton = New ucCustomFormPictureButton
      moStamperButton.Picture = "processhistory,16"

      moStamperButton.Size = New Size(22, 22)
      moStamperButton.Cursor = Cursors.Default
      moStamperButton.Name = "moStamperButton"
      moStamperButton.Tag = "TextBoxButton"
      Controls.Add(moStamperButton)
      AddHandler moStamperButton.Click, Sub() AddStamp()
    End If

    Dim iXPos As Integer = Size.Width - moStamperButton.Size.Width - moStamperButton.Width - 1
    If Not ShowPopOut Then iXPos = Size.Width - moStamperButton.Size.Width - 1

    If BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
      iXPos -= SystemInformation.Border3DSize.Width
    End If
    If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
      iXPos -= SystemInformation.BorderSize.Width
    End If
    If ScrollBars = Windows.Forms.ScrollBars.Vertical OrElse ScrollBars = Windows.Forms.ScrollBars.Both Then
      iXPos -= SystemInformation.VerticalScrollBarWidth
    End If
    If Not clTheme.IsSystemTheme Then
      iXPos -= 1
    End If

    Dim iYPos As Integer = Me.Size.Height - moStamperButton.Size.Height - 1
    If BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
      iYPos -= SystemInformation.Border3DSize.Height
    End If
    If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
      iYPos -= SystemInformation.BorderSize.Height
    End If
    If ScrollBars = Windows.Forms.ScrollBars.Horizontal OrElse ScrollBars = Windows.Forms.ScrollBars.Both Then
      iYPos -= SystemInformation.HorizontalScrollBarHeight
    End If

    moStamperButton.Location = New Point(iXPos, iYPos)
    ResumeLayout(True)
  End Sub

  ''' <summary>
  ''' iSelStart is handed to mdTools.AddStamp together with the current text and then used as the
  ''' caret position after the new text is assigned and the box is focused.
  ''' </summary>
  Private Sub AddStamp()
    Dim iSelStart As Integer
    Me.Text = mdTools.AddStamp(Me.Text, iSelStart, "")
    SetFocus()
    Me.Select(iSelStart, 0)
  End Sub


  ''' <summary>
  ''' Clipboard.SetText throws on a null or empty string, so empty text is skipped. Whitespace-only
  ''' text still counts as non-empty here and is copied.
  ''' </summary>
  Public Sub CopyToClipboard()
    If Not IsEmpty Then System.Windows.Forms.Clipboard.SetText(Me.Text)
  End Sub


  ''' <summary>
  ''' Opens the zoom dialog on a leased data block with this box's text seeded into its
  ''' txtTextField. A read-only box opens the dialog through ShowWithPos with the dialog's form set
  ''' read-only, and nothing is read back. Otherwise the dialog is modal, and on OK the value of
  ''' field "10015" is copied back into this box.
  ''' </summary>
  Public Sub OpenTextBoxDialog()
    Dim obj As frmCustomFormDialog

    Using dbCF As clDataBlockPool.Lease = clDataBlockPool.Acquire(Settings.UID)
      obj = New frmCustomFormDialog(dbCF.DataBlock, "CustomFormTextBox_Zoom", _T("", Nothing), "", True, False, SoftwareIconName, False, False)
      obj.GetControlData.Add("txtTextField", Me.Text)
      dbCF.DataBlock.GetRow(DummyRow, False, False)
      obj.moCF.Fill(clDataBlock.enFillMode.enFillAll, DummyRow, obj.GetControlData)
      ' Keeps the zoomed copy consistent with this box when the stamp button is turned off here.
      If Not Me.ShowStamper Then
        CType(obj.moCF.GetControl("txtTextField"), ucCustomFormTextBox).ShowStamper = False
      End If
      If Me.ReadOnly Then
        obj.moCF.ReadOnly = True
        obj.ShowWithPos(Nothing)

      Else
        If obj.ShowDialogWithPos(Nothing) = Windows.Forms.DialogResult.OK Then
          ' Only the first matching field is applied; the caret then goes to the start of the new
          ' text.
          For Each oField As clRowData.clFieldData In clDataBlock.GatherControlDataForUpdate(obj.Controls)
            If oField.FieldID = "10015" Then
              Me.Text = oField.ValueString
              SetFocus()
              Me.Select(0, 0)
              Exit For
            End If
          Next
        End If
      End If
    End Using
  End Sub

  Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
    Get
      Return moExtension
    End Get
  End Property

#Region " Keyboard Handler Private Event Handlers "
  ''' <summary>
  ''' Matches the exact KeyData, so only Ctrl+A selects all; Ctrl+Shift+A or Ctrl+Alt+A do not.
  ''' </summary>
  Private Sub ucCustomFormTextBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    Select Case e.KeyData
      Case Keys.Control Or Keys.A
        If TypeOf sender Is TextBox Then CType(sender, TextBox).SelectAll()
    End Select
  End Sub
#End Region

#Region " Editinterface "

  ''' <summary>
  ''' The getter strips the separator character, then returns either the provider's data form or the
  ''' trimmed text. The setter assigns the text as given, without provider conversion, and records
  ''' it as mstrOriginalValue, the baseline Validate compares against when reformatting on focus
  ''' loss.
  ''' </summary>
  Public Property Data() As Object Implements ICustomFormControl.Data
    Get
      Dim strData As String = Me.Text
      If strData IsNot Nothing AndAlso strData.Contains(ChrW(30)) Then
        'Remove invisible char used in copy transaction (may cause format problems depending on FormatProvider)
        strData = strData.Replace(ChrW(30), "")
      End If
      If FormatProvider IsNot Nothing Then
        Return FormatProvider.ToData(strData)
      Else
        Return clStrUtil.Trim(strData)
      End If
    End Get
    Set(ByVal Value As Object)
      Me.Text = MakeText(Value)
      mstrOriginalValue = Me.Text
    End Set
  End Property

  ''' <summary>
  ''' Only null or zero-length text counts as empty; a single space makes IsEmpty False.
  ''' </summary>
  Public ReadOnly Property IsEmpty() As Boolean
    Get
      Return String.IsNullOrEmpty(Me.Text)
    End Get
  End Property

  ''' <summary>
  ''' Both accessors go through InvokeIfRequired, so Text can be read or written from a non-UI
  ''' thread.
  ''' </summary>
  Public Overrides Property Text As String
    Get
      Return CStr(Me.InvokeIfRequired(Function() MyBase.Text))
    End Get
    Set(value As String)
      Me.InvokeIfRequired(Sub() MyBase.Text = value)
    End Set
  End Property

  ''' <summary>
  ''' Reported type follows Multiline at call time, so toggling Multiline at runtime changes the
  ''' name returned.
  ''' </summary>
  Public ReadOnly Property TypeName() As String Implements ICustomFormControl.TypeName
    Get
      If Me.Multiline Then
        Return "TextField"
      Else
        Return "TextBox"
      End If
    End Get
  End Property

  ''' <summary>
  ''' Locked maps directly onto Enabled: setting Locked to True enables the control, and False
  ''' disables it.
  ''' </summary>
  Public Property Locked() As Boolean
    Get
      Return Enabled
    End Get
    Set(ByVal Value As Boolean)
      Enabled = Value
    End Set
  End Property

  ''' <summary>
  ''' Integer view of TextAlign using the HorizontalAlignment values: 0 is Left, 1 is Right, 2 is
  ''' Center.
  ''' </summary>
  <DefaultValue(0)>
  Public Property Alignment() As Integer
    Get
      Return CInt(MyBase.TextAlign)
    End Get
    Set(ByVal Value As Integer)
      MyBase.TextAlign = CType(Value, HorizontalAlignment)
    End Set
  End Property

  Public Property ControlName As String Implements ICustomFormControl.ControlName
    Get
      Return Extension.Name
    End Get
    Set(value As String)
      Extension.Name = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Created only when a ValidatorType other than enNone is assigned; KeyPress restarts it, so a
  ''' quiet validation fires 900 ms after the last keystroke.
  ''' </summary>
  WithEvents mValidateTimer As Windows.Forms.Timer

#Region " Vererbte Procedures "
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' The tooltip and timer are released before the base disposal.
    If moToolTip IsNot Nothing Then moToolTip.Dispose()
    If mValidateTimer IsNot Nothing Then mValidateTimer.Dispose()
    MyBase.Dispose(disposing)
  End Sub
#End Region

#Region " Validation "
  Dim mbValidate As clControlValidatorType = clControlValidatorType.enNone

  ''' <summary>
  ''' enNone only hides an existing icon and returns. Any other type builds a new hidden icon box, a
  ''' square of Height - 2 at the right edge (a height of 24 gives 22 x 22 at Left = Width - 22),
  ''' and adds it to Controls. It also creates the debounce timer and sets up the balloon. In design
  ''' mode the info icon is shown so the validation setting is visible on the surface.
  ''' </summary>
  Public Property ValidatorType As clControlValidatorType Implements ICustomFormValidatingControl.ValidatorType
    Get
      Return mbValidate
    End Get
    Set(value As clControlValidatorType)
      mbValidate = value

      If value = clControlValidatorType.enNone Then
        If moIcon IsNot Nothing Then
          moIcon.Visible = False
        End If
        Return
      End If

      moIcon = New ucMimevelPictureBox
      moIcon.Height = Me.Height - 2
      moIcon.Width = moIcon.Height
      moIcon.Left = Me.Width - moIcon.Width
      moIcon.Visible = False
      AddHandler moIcon.Invalidated, AddressOf OnMoIconInvalidated
      AddHandler moIcon.MouseMove, AddressOf moIcon_MouseMove
      Me.Controls.Add(moIcon)

      mValidateTimer = New Timer
      ' The timer ends up stopped either way; only KeyPress starts it.
      mValidateTimer.Enabled = Not Me.DesignMode
      mValidateTimer.Interval = 900
      mValidateTimer.Stop()

      Me.InitToolTip(_T("", Nothing), If(Me.DesignMode, ToolTipIcon.Info, ToolTipIcon.None))

      If Me.DesignMode Then
        SetValidationIcon(Icons.info_16)

        moIcon.Visible = True

      End If
    End Set
  End Property

  Public Property ValidatorRegEx As String Implements ICustomFormValidatingControl.ValidatorRegEx

  Public Property ValidatorErrorMessage As String Implements ICustomFormValidatingControl.ValidatorErrorMessage

  ''' <summary>
  ''' The interface entry treats the call as a focus loss, so a FormatProvider also reformats the
  ''' text.
  ''' </summary>
  Public Sub Validate() Implements ICustomFormValidatingControl.Validate
    Validate(True)
  End Sub

  ''' <summary>
  ''' Validates without reformatting. Returns Nothing for OK or NotChecked results, and also when
  ''' the control has no "set" field ID. Otherwise the message is prefixed with the field's
  ''' FriendlyHeader when FieldMap knows the ID; a header "Email" with message "invalid" gives
  ''' "Email: invalid".
  ''' </summary>
  Public Function GetValidationError() As String Implements ICustomFormValidatingControl.GetValidationError
    Validate(False)
    If moValidationResult Is Nothing OrElse
      moValidationResult.Result.IsAnyOf(clControlValidatorResult.enValidationResult.enOK, clControlValidatorResult.enValidationResult.enNotChecked) Then
      Return Nothing

    Else
      Dim strMsg As String = moValidationResult.Message
      Dim strFieldID As String = Me.Extension.TagHandler("set")
      If mdTools.IsEmpty(strFieldID) Then
        Return Nothing
      Else
        If FieldMap.ContainsKey(strFieldID) Then strMsg = FieldMap(strFieldID).FriendlyHeader & ": " & strMsg
        Return strMsg
      End If
    End If
  End Function

  Public Property ValidationErrorPreventsSave As enOnOffDefault = enOnOffDefault.Default Implements ICustomFormValidatingControl.ValidationErrorPreventsSave

  ''' <summary>
  ''' One result object reused across runs: the validators and the ValidateControlData handlers
  ''' write into it, and WndProc, the icon logic and GetValidationError read it.
  ''' </summary>
  Private moValidationResult As New clControlValidatorResult

  Friend ReadOnly Property ValidationResult As clControlValidatorResult
    Get
      Return moValidationResult
    End Get
  End Property

  ''' <summary>
  ''' Steps run in this order: stop the debounce timer; on focus loss, reformat through the
  ''' FormatProvider; decide the result; map it to an icon and ToolTipIcon; set the tooltip text and
  ''' pop the balloon if focused. Disabled controls skip the validators and count as OK. enNone
  ''' returns before the tooltip text is touched.
  ''' </summary>
  Public Sub [Validate](lostFocus As Boolean)
    mValidateTimer?.Stop()
    If FormatProvider IsNot Nothing And lostFocus Then
      ' s2 is the output form of the current text; the comparisons against mstrOriginalValue
      ' decide whether that assignment raises TextChanged.
      Dim s2 As String = FormatProvider.ToOutput(Me.Text)
      If mstrOriginalValue <> s2 AndAlso FormatProvider.ToEdit(mstrOriginalValue) <> Me.Text Then
        ' If the new value (in EDIT FORMAT) does not convert to the new value (in OUTPUT FORMAT e.g. account #), it has to be incorrect format -> convert to OUTPUT FORMAT to show correct.
        Me.Text = s2

      Else
        ' If the new value DOES convert to the new value, we know the user entered account # omitting the separators, e.g. 1440245678 and the error is only temporary. Don't correct.
        ' since we suppress all property changed processing, we need to make sure the text actually does get assigned, in case it differs from the actual input in an invisible way.
        ' Set Text locked
        Using moLockTextChanged.Lock()
          Me.Text = s2
          Me.Invalidate()
        End Using
      End If
    End If

    ' A disabled control always counts as OK, so it never yields a message from
    ' GetValidationError; its icon is not updated in this branch.
    If Not Me.Enabled Then
      moValidationResult.Result = clControlValidatorResult.enValidationResult.enOK
    Else

      Select Case ValidatorType
        Case clControlValidatorType.enNone
          Exit Sub

        Case clControlValidatorType.enEMail, clControlValidatorType.enIBAN, clControlValidatorType.enNotEmpty,
             clControlValidatorType.enGIIN, clControlValidatorType.enPhoneNumber,
             clControlValidatorType.enRegExp, clControlValidatorType.enLEI,
             clControlValidatorType.enISIN, clControlValidatorType.enWKN, clControlValidatorType.enFSAK, clControlValidatorType.enBBK
          Try
            If ValidatorType = clControlValidatorType.enRegExp Then
              clControlValidator.Validate(Me, ValidatorType, ValidatorRegEx, ValidatorErrorMessage,
                                          Me.moValidationResult)
            Else
              clControlValidator.Validate(Me, ValidatorType, Nothing, Nothing, Me.moValidationResult)
            End If
          Catch ex As Exception
            moValidationResult.Result = clControlValidatorResult.enValidationResult.enError
            moValidationResult.Message = ex.Message
          End Try
        Case clControlValidatorType.enCustomScript
          RaiseEvent ValidateControlData(Me, moValidationResult)
      End Select

      Select Case moValidationResult.Result

        ' NotChecked hides the icon; WndProc also skips the icon's non-client handling while the
        ' result is NotChecked.
        Case clControlValidatorResult.enValidationResult.enNotChecked
          SetValidationIcon(Nothing)
          moIcon.Visible = False
          Me.ToolTipIcon = ToolTipIcon.Info

        Case clControlValidatorResult.enValidationResult.enOK
          SetValidationIcon(Icons.ok_grey_16)
          Me.ToolTipIcon = ToolTipIcon.Info

        Case clControlValidatorResult.enValidationResult.enInfo
          SetValidationIcon(Icons.info_16)
          Me.ToolTipIcon = ToolTipIcon.Info

        Case clControlValidatorResult.enValidationResult.enWarn
          SetValidationIcon(Icons.warning_16)
          Me.ToolTipIcon = ToolTipIcon.Warning

        Case clControlValidatorResult.enValidationResult.enError
          SetValidationIcon(Icons.error_16)
          Me.ToolTipIcon = ToolTipIcon.Error

      End Select
    End If

    Select Case moValidationResult.Result
      Case clControlValidatorResult.enValidationResult.enOK,
           clControlValidatorResult.enValidationResult.enNotChecked
      Case clControlValidatorResult.enValidationResult.enInfo,
           clControlValidatorResult.enValidationResult.enWarn,
           clControlValidatorResult.enValidationResult.enError
    End Select
    If String.IsNullOrEmpty(moValidationResult.Message) Then
      Me.ToolTipText = Nothing
    Else
      Me.ToolTipText = moValidationResult.Message
      ' Only the focused box pops the balloon, so timer-driven validation while typing shows at
      ' once; other boxes just refresh the text shown on hover.
      If Me.Focused Then
        ShowToolTip(5000, Me.ToolTipText)
      End If
    End If

    ' Binds the current message to the icon so hovering over it shows the balloon.
    If moIcon IsNot Nothing And IsNotEmpty(Me.ToolTipText) Then
      AssociateToolTip(moIcon)
    End If
  End Sub

  ''' <summary>
  ''' Repaints just the icon's rectangle within this control.
  ''' </summary>
  Private Sub moIconWindowlessRedraw(sender As Object, e As EventArgs)
    Invalidate(New Rectangle(moIcon.Left, moIcon.Top, moIcon.Width, moIcon.Height))
  End Sub

  ''' <summary>
  ''' Requires moIcon to exist, which holds once a non-enNone ValidatorType has been assigned.
  ''' </summary>
  Private Sub SetValidationIcon(img As Image)
    moIcon.Image = img
    InvalidateControlArea()
  End Sub

#Region "Windowless repaint"

  ''' <summary>
  ''' Password modes are masked one symbol per character, so "abc" paints as three mask symbols. The
  ''' text is drawn at offset (2, 2) and layout is handed to DrawWindowlessTextbox through the
  ''' callback.
  ''' </summary>
  Friend Overrides Sub WindowlessPaint(e As PaintEventArgs)
    Dim strText As String = Me.Text
    If Me.UseSystemPasswordChar Then
      strText = New String("●"c, strText.Length)
    ElseIf PasswordChar <> vbNullChar Then
      strText = New String(PasswordChar, strText.Length)
    End If
    manager.WindowlessPaint(e.Graphics, strText, New Point(2, 2),
                                            New WindowlessTextBoxBehaviourManager.AdditionalPaintCallbackHandlers(AddressOf Me.DrawWindowlessTextbox))
  End Sub

  ''' <summary>
  ''' Reserves a square as wide as the layout height at the right edge and narrows the ByRef
  ''' layoutRect so the base draws the text beside it. For a layout of (0, 0, 200, 20) the icon rect
  ''' is (180, 0, 20, 20), the text width becomes 180, and the image is drawn at (182, 0, 18, 18).
  ''' </summary>
  Protected Overrides Sub DrawWindowlessTextbox(gfx As Graphics, ByRef layoutRect As Rectangle)
    Dim iconRect As Rectangle = Rectangle.Empty
    If Me.moIcon?.Image IsNot Nothing AndAlso Me.ValidatorType <> clControlValidatorType.enNone Then
      iconRect = GetValidationIconRect(layoutRect.Left, layoutRect.Top, layoutRect.Width, layoutRect.Height)
      moIcon.Left = iconRect.Left
      layoutRect.Width = moIcon.Left - layoutRect.Left
    End If

    MyBase.DrawWindowlessTextbox(gfx, layoutRect)

    'Draw eventual validation icon
    If Not iconRect.IsEmpty Then gfx.DrawImage(moIcon.Image, New Rectangle(iconRect.Left + 2, iconRect.Top, iconRect.Width - 2, iconRect.Height - 2))

  End Sub
#End Region

#Region " Tooltip related methods "
  ''' <summary>
  ''' Own balloon used when no ucCustomForm ancestor is found; ShowToolTip disposes it and clears it
  ''' once such an ancestor exists.
  ''' </summary>
  Private moToolTip As Windows.Forms.ToolTip = Nothing
  Private moIcon As ucMimevelPictureBox

  ''' <summary>
  ''' Creates the ToolTip once and reconfigures it on every call: balloon style, 20 s auto-pop, 100
  ''' ms initial delay and the given title and icon.
  ''' </summary>
  Public Sub InitToolTip(strTitle As String, nIcon As ToolTipIcon)
    ToolTipIcon = nIcon
    If moToolTip Is Nothing Then moToolTip = New Windows.Forms.ToolTip
    moToolTip.IsBalloon = True
    moToolTip.ShowAlways = True
    moToolTip.UseAnimation = True
    moToolTip.ToolTipTitle = strTitle
    moToolTip.AutoPopDelay = 20000
    moToolTip.InitialDelay = 100
    moToolTip.ReshowDelay = 0
    moToolTip.ToolTipIcon = nIcon
  End Sub

  ''' <summary>
  ''' Passing Nothing removes every association instead of binding one control.
  ''' </summary>
  Public Sub AssociateToolTip(oCtrl As Control)
    If moToolTip IsNot Nothing Then
      If oCtrl IsNot Nothing Then
        moToolTip.SetToolTip(oCtrl, Me.ToolTipText)

      Else
        If moToolTip IsNot Nothing Then moToolTip.RemoveAll()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Anchors the balloon 8 px inside the icon, in the parent's coordinates, since Me.Left and
  ''' Me.Top are added to the icon's position; requires moIcon.
  ''' </summary>
  Public Sub ShowToolTip(nMilliSeconds As Integer, strMessage As String)
    Dim cg As ucCustomForm = FindTopLevelAncestor(Of ucCustomForm)(Me, 100)
    Dim ptShow As Point = New Point(Me.Left + moIcon.Left + 8, Me.Top + moIcon.Top + 8)
    ShowToolTip(nMilliSeconds, strMessage, ptShow)
  End Sub

  ''' <summary>
  ''' Remembers the last balloon shown so repeated mouse moves do not keep re-showing an identical
  ''' one.
  ''' </summary>
  Private Class clTooltipState
    Friend showPoint As Point
    Friend expireTime As DateTime
    Friend icon As ToolTipIcon
    Friend text As String

    Friend Sub New(ptShow As Point, nMilliSeconds As Integer, strMessage As String, toolTipIcon As ToolTipIcon)
      Me.expireTime = Date.Now.AddMilliseconds(nMilliSeconds)
      Me.showPoint = ptShow
      Me.text = strMessage
      Me.icon = toolTipIcon
    End Sub

    ''' <summary>
    ''' True once the display time has passed or when point, text or icon differ. A balloon shown
    ''' for 3000 ms and requested again unchanged 1 s later is suppressed; 4 s later it is shown
    ''' again.
    ''' </summary>
    Friend Function Changed(ptShow As Point, nMilliSeconds As Integer, strMessage As String, toolTipIcon As ToolTipIcon) As Boolean
      Return Date.Now > Me.expireTime OrElse Me.showPoint <> ptShow OrElse Me.text <> strMessage OrElse Me.icon <> toolTipIcon
    End Function
  End Class

  Private moTooltipShowState As clTooltipState = Nothing

  ''' <summary>
  ''' With a ucCustomForm ancestor, the form shows the balloon at the icon using ToolTipText and
  ''' ToolTipIcon, so duration, point and strMessage are not used on that path. Without one, the own
  ''' ToolTip shows at ptShow, and the state check lets through only changed requests; the first
  ''' call always passes because a missing state yields True. That path requires InitToolTip to have
  ''' created moToolTip.
  ''' </summary>
  Public Sub ShowToolTip(nMilliSeconds As Integer, strMessage As String, ptShow As Point)
    Dim toplevelCustomForm As ucCustomForm = FindTopLevelAncestor(Of ucCustomForm)(Me, 100)

    If toplevelCustomForm IsNot Nothing Then
      'Show embedded within CustomForm (to prevent overlapping problem, also WPF)
      If moToolTip IsNot Nothing AndAlso Me.IsHandleCreated Then
        moToolTip.Hide(Me)
        moToolTip.Dispose()
        moToolTip = Nothing
      End If

      toplevelCustomForm.ShowToolTip(moIcon, Me.ToolTipText, Me.ToolTipIcon)
    Else
      If If(moTooltipShowState?.Changed(ptShow, nMilliSeconds, strMessage, Me.ToolTipIcon), True) Then
        moTooltipShowState = New clTooltipState(ptShow, nMilliSeconds, strMessage, Me.ToolTipIcon)
        Me.ToolTipText = strMessage
        If moToolTip.ToolTipIcon <> Me.ToolTipIcon Then moToolTip.ToolTipIcon = Me.ToolTipIcon
        moToolTip.Hide(Me.Parent)
        moToolTip.Show(Me.ToolTipText, Me.Parent, ptShow, nMilliSeconds)
        moToolTip.Show(Me.ToolTipText, Me.Parent, ptShow, nMilliSeconds)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Hides the own balloon if it still exists, otherwise the one shown through the ancestor form's
  ''' ToolTipControl.
  ''' </summary>
  Private Sub HideToolTip()
    If Me.moIcon Is Nothing Then Return
    If Me.moToolTip IsNot Nothing Then
      Me.moToolTip.Hide(Me.Parent)
    Else
      Dim cg As ucCustomForm = FindTopLevelAncestor(Of ucCustomForm)(Me, 100)
      If cg IsNot Nothing Then cg.ToolTipControl.Hide(Me)
    End If
  End Sub

  Public Overrides Sub BaseSetVisible(bVisible As Boolean)
    MyBase.BaseSetVisible(bVisible)
  End Sub

  ''' <summary>
  ''' Set when a hover opened the balloon, so leaving the icon hides it only once and moving inside
  ''' it does not re-show it on every message.
  ''' </summary>
  Dim mbForceTooltip As Boolean = False

  ''' <summary>
  ''' e.Location is converted to control coordinates by subtracting Me.Location, so it arrives in
  ''' the parent's coordinates. Hovering the icon shows the message for 3 s, and the method returns
  ''' there. Elsewhere, a box without an icon shows a non-empty message at its own location for 5 s
  ''' while X lies within its span.
  ''' </summary>
  Public Overrides Sub WindowlessMouseMove(e As MouseEventArgs)
    MyBase.WindowlessMouseMove(e)
    If moIcon IsNot Nothing Then
      Dim pCtrl As New Point(e.Location.X - Me.Location.X,
                             e.Location.Y - Me.Location.Y)
      If Between(pCtrl.X, moIcon.Left, moIcon.Right) AndAlso Between(pCtrl.Y, moIcon.Top, moIcon.Bottom) Then
        If IsVisible Then
          ShowToolTip(3000, Me.ToolTipText)
          mbForceTooltip = True
        ElseIf mbForceTooltip Then
          HideToolTip()
          mbForceTooltip = False
        End If
        Exit Sub
      End If
    End If

    If Between(e.Location.X, Me.Left, Me.Left + Me.Width) Then
      If IsNotEmpty(Me.ToolTipText) Then
        If moIcon Is Nothing Then
          ShowToolTip(5000, Me.ToolTipText, Me.Location)
        End If
      End If
    End If
  End Sub
#End Region

#Region " Validation "
  Public ReadOnly Property WindowRectangle As Rectangle
    Get
      Return moWindowRectangle
    End Get
  End Property

  Private moWindowRectangle As Rectangle

  ''' <summary>
  ''' Under a custom theme outside performance mode: a Fixed3D border has its client rectangle
  ''' shrunk by the theme's border sizes during WM_NCCALCSIZE; WM_DRAWITEM is swallowed; and
  ''' WM_NCPAINT is painted by OnWmNcPaint. While a validator is active and the result is checked,
  ''' the icon gets its own handling: its width is reserved in the non-client area, hit tests there
  ''' report client, and mouse moves over it go to the icon box. Messages a branch consumes skip the
  ''' final base call through drawDefault or an early Return.
  ''' </summary>
  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    Dim drawDefault As Boolean = True
    If Not clTheme.IsSystemTheme AndAlso
      Not clMimevel2023Theme.PerformanceMode Then

      If m.Msg = WM_NCCALCSIZE Then
        If Me.BorderStyle = BorderStyle.Fixed3D Then
          MyBase.WndProc(m)
          Dim rc As Win32.RECT = CType(m.GetLParam(GetType(Win32.RECT)), Win32.RECT)
          Dim borderSize As Padding = clTheme.Current.GetNcAreaBorderSizes(Me)
          rc.top += borderSize.Top
          rc.left += borderSize.Left
          rc.right -= borderSize.Right
          rc.bottom -= borderSize.Bottom
          Runtime.InteropServices.Marshal.StructureToPtr(rc, m.LParam, True)
          m.Result = IntPtr.Zero
          drawDefault = False
        End If

      ElseIf m.Msg = WM_DRAWITEM Then
        drawDefault = False
      ElseIf m.Msg = WM_NCPAINT Then
        drawDefault = OnWmNcPaint(m)
      End If
      If ValidatorType <> clControlValidatorType.enNone AndAlso moValidationResult.Result <> clControlValidatorResult.enValidationResult.enNotChecked Then
        If m.Msg = WM_NCCALCSIZE Then
          ' Only the plain RECT form (wParam zero) gets the icon reservation. If the themed branch
          ' above already ran the base handler, the rectangle read here is the border-adjusted one
          ' and the base is not called twice. For a rect 200 wide and 24 tall the reserve is 24,
          ' so the icon Left becomes 176 and rc.right becomes 176.
          If m.WParam = IntPtr.Zero Then
            If drawDefault Then MyBase.WndProc(m)  ' passes WM_NCCALCSIZE
            Dim rc As Win32.RECT = CType(m.GetLParam(GetType(Win32.RECT)), Win32.RECT)

            Dim marginRect As Rectangle = GetValidationIconRect(rc.left, rc.top, rc.right - rc.left, rc.bottom - rc.top)
            Me.moIcon.Left = (rc.right - rc.left - marginRect.Width)
            rc.right -= marginRect.Width
            Runtime.InteropServices.Marshal.StructureToPtr(rc, m.LParam, True)
            m.Result = IntPtr.Zero
            drawDefault = False
          Else
            MyBase.WndProc(m)  ' passes WM_NCCALCSIZE
          End If
          drawDefault = False
          ' Returns directly so the final base call cannot process WM_NCCALCSIZE a second time.
          Return

        ElseIf m.Msg = WM_NCHITTEST Then
          If IsMouseMessageInsideMoIcon(m.LParam) Then
            ' 1 is the Win32 HTCLIENT code, so clicks and moves over the icon's non-client strip
            ' are treated as client-area input.
            m.Result = New IntPtr(1)
            drawDefault = False
          End If
        ElseIf m.Msg = WM_NCPAINT Then

          ' Border and icon painting already happened in OnWmNcPaint in the themed branch above;
          ' this branch refreshes the button backgrounds.
          If Me.Parent Is Nothing OrElse Not Me.IsVisible Then Return
          If Me.Width <= 0 Or Me.Height <= 0 Then Return
          If moIcon Is Nothing Then Exit Sub
          'this is not a managed graphic so we need
          'to dispose it later
          Dim hdc As IntPtr = Win32.GetDCEx(Me.Handle, IntPtr.Zero, &H10001)

          'Creates a managed graphic out of an unmanaged pointer
          Using gfx As Graphics = Graphics.FromHdc(hdc)

            Dim scalingFactor As Double = 1.0 / FontAutoScaleFactor.Width
            Using iconImg As New Bitmap(Math.Max(1, GetAutoScaleRevertedX(moIcon.Width)) - 5, GetAutoScaleRevertedX(moIcon.Height) - 5, gfx)
              Using mg As Graphics = Graphics.FromImage(iconImg)
                ' This is where a color chosen by SetIconBackgroundColor reaches the existing
                ' buttons on each non-client repaint.
                If moPopOutButton IsNot Nothing Then moPopOutButton.BackColor = IconBackgroundColor
                If moStamperButton IsNot Nothing Then moStamperButton.BackColor = IconBackgroundColor
                If moCopyButton IsNot Nothing Then moCopyButton.BackColor = IconBackgroundColor

                Using sb As New SolidBrush(IconBackgroundColor)
                  mg.FillRectangle(sb, Rectangle.FromLTRB(0, 0, iconImg.Width - 5, iconImg.Height))
                End Using
              End Using
            End Using

          End Using

          ' Releases the device context obtained from GetDCEx above.
          Win32.ReleaseDC(Me.Handle, hdc)
          m.Result = New IntPtr(1)

        ElseIf m.Msg = WM_NCMOUSEMOVE Then 'be aware that you always miss the first message because the ToolTip is not active!
          'WM_MOUSEMOVE for non-client area
          'LParam represents the mouse position in screen coordinates.
          Dim lParam = m.LParam
          Dim pt As Point = New Point(lParam.ToInt32())
          ' Hides a hover balloon this control opened earlier.
          If moIcon.ClientRectangle.Contains(pt) Then
            If mbForceTooltip Then
              HideToolTip()
              mbForceTooltip = False
            End If
          End If

        ElseIf m.Msg = WM_MOUSEMOVE Then
          'WM_MOUSEMOVE for client area
          'LParam represents the mouse position in client coordinates.
          Dim lParam = m.LParam
          Dim pt As Point = New Point(lParam.ToInt32())
          ' Inclusive bounds trimmed by one pixel on the right and top and two at the bottom. The
          ' point is rebased to the icon's client coordinates and packed as x in the low word and
          ' y in the high word: (190, 5) with icon Left 180 gives 10 | (5 << 16) = 327690.
          If Between(pt.X, moIcon.Left, moIcon.Right - 1) AndAlso Between(pt.Y, moIcon.Top + 1, moIcon.Bottom - 2) Then
            Dim val As UInteger
            val = CType(pt.X - moIcon.Left, UInteger) Or CType(pt.Y << 16, UInteger)
            m.Result = Win32.SendMessage(moIcon.Handle, WM_MOUSEMOVE, m.WParam, New IntPtr(val))

            ' Shows at most once per entry into the icon; the Return keeps the move from reaching
            ' the text box's own handler.
            If IsVisible AndAlso Not mbForceTooltip Then
              ShowToolTip(4000, Me.ToolTipText)
              mbForceTooltip = True
            End If
            Return
          Else
            If mbForceTooltip Then
              HideToolTip()
              mbForceTooltip = False
            End If
          End If
        End If
      End If
    End If ' NOT IsSystemTheme

    If drawDefault Then MyBase.WndProc(m)
  End Sub

  ''' <summary>
  ''' The base paints first; then a window DC, which covers the frame, is clipped to everything
  ''' outside the inner area so only the border region is filled with BackColor and drawn by the
  ''' theme. For a client area of 200 x 24 with 1 px borders the excluded area is (1, 1, 198, 22);
  ''' in multiline mode it also loses the DPI-specific scroll bar width. Returns False after
  ''' painting so WndProc does not run the default handler again, and True on the early exits.
  ''' </summary>
  Private Function OnWmNcPaint(m As Message) As Boolean
    MyBase.WndProc(m)

    If Me.Parent Is Nothing OrElse Not Me.IsVisible Then Return True
    If Me.Width <= 0 Or Me.Height <= 0 Then Return True

    Dim hdc As IntPtr = Win32.GetWindowDC(Me.Handle)
    Using gfx As Graphics = Graphics.FromHdc(hdc)
      Dim borderSize = clTheme.Current.GetNcAreaBorderSizes(Me)
      Dim areaToPaint As New Rectangle(
        borderSize.Left,
        borderSize.Top,
        Me.ClientRectangle.Width - borderSize.Horizontal,
        Me.ClientRectangle.Height - borderSize.Vertical)

      If Me.Multiline Then
        ' make area for VerticalScrollbar
        areaToPaint.Width -= SystemInformation.GetVerticalScrollBarWidthForDpi(CInt(gfx.DpiX))
      End If

      gfx.ExcludeClip(areaToPaint)

      Using br = New SolidBrush(Me.BackColor)
        gfx.FillRectangle(br,
          New Rectangle(0, 0, Me.Width, Me.Height))
      End Using
      clTheme.Current.DrawTextbox(gfx, Me)

      ' The validation image is drawn onto the frame only while the control is enabled.
      If moIcon IsNot Nothing AndAlso moIcon.Image IsNot Nothing AndAlso Me.Enabled Then
        gfx.DrawImage(moIcon.Image, New Rectangle(moIcon.Left + 2, 2, moIcon.Width, moIcon.Height - 2))
      End If

    End Using
    Win32.ReleaseDC(Me.Handle, hdc)
    Return False
  End Function

  ''' <summary>
  ''' A size change moves the themed non-client frame, so the whole window is redrawn rather than
  ''' only the client area.
  ''' </summary>
  Protected Overrides Sub OnClientSizeChanged(e As EventArgs)
    MyBase.OnClientSizeChanged(e)
    If Me.IsHandleCreated Then
      frmStyledDataExplorerForm.Win32.RedrawWindowFull(Me.Handle, IntPtr.Zero, IntPtr.Zero, 1025)
    End If

  End Sub

  ''' <summary>
  ''' A square whose side equals the given height, flush with the right edge: left 0, width 200,
  ''' height 24 gives (176, 0, 24, 24).
  ''' </summary>
  Private Function GetValidationIconRect(left As Integer, top As Integer, width As Integer, height As Integer) As Rectangle
    Dim iconWidth As Integer = height
    Return New Rectangle(left + width - iconWidth, top, iconWidth, iconWidth)
  End Function

  ''' <summary>
  ''' Splits lParam into the low word (x) and the high word (y) of a screen position, converts it to
  ''' client coordinates, and tests it against the icon's column from the top edge; screen (500,
  ''' 300) arrives as 300 * 65536 + 500.
  ''' </summary>
  Private Function IsMouseMessageInsideMoIcon(lParam As IntPtr) As Boolean
    'Extract the low-order and high-order values from LParam
    Dim x As Int32 = lParam.ToInt32() And &HFFFF
    Dim y As Int32 = lParam.ToInt32() \ &H10000
    'Create a point from x and y
    Dim screenMousePos As New Point(x, y)
    'Create a rectangle of the window and the menu icon
    Dim r As New Rectangle(moIcon.Left, 0, moIcon.Width, moIcon.Height)
    ' Check the point is inside the menu icon
    If r.Contains(Me.PointToClient(screenMousePos)) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Fires for moves over the icon's own window, including those WndProc forwards to it; shows the
  ''' message for 4 s once per entry.
  ''' </summary>
  Private Sub moIcon_MouseMove(sender As Object, e As MouseEventArgs)
    If Me.IsVisible AndAlso Not mbForceTooltip Then
      ShowToolTip(4000, Me.ToolTipText)
      mbForceTooltip = True
    End If
  End Sub

#End Region

#End Region

  ''' <summary>
  ''' Under a custom theme the sunken client edge is dropped so Windows does not draw it;
  ''' OnWmNcPaint draws the themed frame instead.
  ''' </summary>
  Protected Overrides ReadOnly Property CreateParams As CreateParams
    Get
      Dim params As CreateParams = MyBase.CreateParams

      'Only remove the WS_EX_CLIENTEDGE Borderstyle extended style (paint manually)
      If Not clMimevel2023Theme.PerformanceMode AndAlso Not clTheme.IsSystemTheme Then params.ExStyle = (params.ExStyle And (Not WS_EX_CLIENTEDGE))
      Return params
    End Get
  End Property

  Public Sub SetFocus() Implements ICustomFormControl.SetFocus
    Me.Select()
  End Sub

  ''' <summary>
  ''' Switches to the edit form on entry with TextChanged suppressed and saves the displayed value
  ''' as mstrOriginalValue, which Validate(True) compares against on exit. sender is this control,
  ''' since the handler is bound to Me.GotFocus.
  ''' </summary>
  Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
    If FormatProvider IsNot Nothing Then
      ' Because the cursor position is lost when the text is changed by the handler
      ' (if the provided code sets the cursor to an absolute position (0,-1))
      With CType(sender, ucCustomFormTextBox)
        Using moLockTextChanged.Lock()
          mstrOriginalValue = .Text
          .Text = FormatProvider.ToEdit(.Text)
        End Using
      End With
    End If
  End Sub

  ''' <summary>
  ''' Baseline of the displayed text, set by the Data setter and on focus entry and read when
  ''' validating on focus loss.
  ''' </summary>
  Dim mstrOriginalValue As String = Nothing

  ''' <summary>
  ''' While held, OnTextChanged returns before the base, so provider-driven text swaps raise no
  ''' TextChanged and trigger no repaint.
  ''' </summary>
  Private moLockTextChanged As New clAutoLock

  ''' <summary>
  ''' Invalidate is needed because windowless painting draws the text itself.
  ''' </summary>
  Protected Overrides Sub OnTextChanged(e As EventArgs)
    If moLockTextChanged.IsLocked Then Return
    MyBase.OnTextChanged(e)
    Invalidate()
  End Sub

  ''' <summary>
  ''' Restarting the timer debounces validation to 900 ms after the last key; the timer exists
  ''' whenever ValidatorType is above enNone because its setter created it. FixChar may substitute
  ''' the typed character, and a character the provider rejects is marked handled and never
  ''' inserted.
  ''' </summary>
  Private Sub TextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
    If ValidatorType > clControlValidatorType.enNone Then
      mValidateTimer.Stop()
      mValidateTimer.Start()
    End If
    If FormatProvider IsNot Nothing Then
      e.KeyChar = FormatProvider.FixChar(e.KeyChar)
      e.Handled = Not FormatProvider.IsValidChar(e.KeyChar)
    End If
  End Sub

  ''' <summary>
  ''' Full validation with reformatting on focus loss; this handler does not set e.Cancel, so focus
  ''' can leave even when the result is an error.
  ''' </summary>
  Private Sub TextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
    Validate(True)
  End Sub

  ''' <summary>
  ''' Quiet validation without reformatting; Validate stops the timer first, so each typing pause
  ''' fires it once.
  ''' </summary>
  Private Sub mValidateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mValidateTimer.Tick
    [Validate](False)
  End Sub

  Public Overrides Sub ResetBackColor()
    Me.BackColor = DefaultBackColor
  End Sub

  ''' <summary>
  ''' Converts the icon's client rectangle through screen coordinates into the parent's and
  ''' invalidates it there, children included, so the area behind the icon repaints.
  ''' </summary>
  Private Sub OnMoIconInvalidated(sender As Object, e As InvalidateEventArgs)
    If moIcon Is Nothing Or Parent Is Nothing Then Return
    Dim region As Rectangle = moIcon.ClientRectangle
    region = moIcon.RectangleToScreen(region)
    region = Parent.RectangleToClient(region)
    Parent.Invalidate(region, True)
  End Sub


  Protected Overrides Sub OnReadOnlyChanged(e As EventArgs)
    ' Colors are compared by ARGB value, because Color equality also compares known-color identity
    ' and would miss an equal color built from raw values.
    MyBase.OnReadOnlyChanged(e)

    'Enable to parent to have probably enabled/disabled backcolor
    If IsOneOf(Me.BackColor.ToArgb(), New Integer() {SystemColors.Window.ToArgb(), SystemColors.Control.ToArgb()}) Then Me.BackColor = Nothing

    'Make sure BackColor gets correctly set, when ReadOnly is set to False
    If Me.ReadOnly Then Me.BackColor = Me.BackColor
  End Sub

  ''' <summary>
  ''' The color is recomputed from this instance's state but applied to ctl's buttons; passing Me
  ''' refreshes this box's own buttons.
  ''' </summary>
  Public Sub ChangeButtonColor(ctl As ucCustomFormTextBox)
    Me.SetIconBackgroundColor()
    If ctl.moPopOutButton IsNot Nothing Then ctl.moPopOutButton.BackColor = IconBackgroundColor
    If ctl.moStamperButton IsNot Nothing Then ctl.moStamperButton.BackColor = IconBackgroundColor
    If ctl.moCopyButton IsNot Nothing Then ctl.moCopyButton.BackColor = IconBackgroundColor

  End Sub

#Region " ucToolStripItemContainer "

  ''' <summary>
  ''' Tool strip item hosting a new ucCustomFormTextBox, exposed through the ComboBox field. The
  ''' item forwards the box's TextChanged as its change event and maps Tag and Data onto the hosted
  ''' box. The attribute offers it in the ToolStrip and StatusStrip designers.
  ''' </summary>
  <ToolStripItemDesignerAvailability(ToolStripItemDesignerAvailability.ToolStrip Or ToolStripItemDesignerAvailability.StatusStrip)>
  Public Class ucTextBoxForToolbar
    Inherits ucToolStripItemContainer
    Public ComboBox As ucCustomFormTextBox
    Private _Checked As Boolean

    Public Sub New()
      MyBase.New(New ucCustomFormTextBox)
      Me.Checked = False
      Me.AutoSize = False
      Me.ComboBox = CType(Me.Control, ucCustomFormTextBox)
      AddHandler ComboBox.TextChanged, Sub(eventSender, eventArgs)
                                         Me.RaiseEventChange(eventSender, eventArgs)
                                       End Sub
    End Sub

    Public Property Checked As Boolean
      Get
        Return _Checked
      End Get
      Set(value As Boolean)
        _Checked = value
      End Set
    End Property

    ''' <summary>
    ''' Shadows is not virtual, so Tag read through a base-typed reference returns the item's own
    ''' Tag, not the hosted box's.
    ''' </summary>
    Public Shadows Property Tag As Object
      Get
        Return ComboBox.Tag
      End Get
      Set(value As Object)
        ComboBox.Tag = value
      End Set
    End Property

    <DefaultValue("")>
    Public Overrides Property Data As Object
      Get
        Return ComboBox.Data
      End Get
      Set(Value As Object)
        ComboBox.Data = Value
      End Set
    End Property

  End Class
#End Region

End Class
