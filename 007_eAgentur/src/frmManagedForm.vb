' Base class for the application's managed windows. It links a form to a data block, registers
' data-bound forms with mdForm, and restores and saves each window's size and position. It also
' builds numbered window titles, applies theme styling on load, relays key and change events from
' child objects, and renders itself into a metafile for paged printing and preview. Load restores
' the saved geometry and then sets mbSizeInit. Geometry is only saved once ShowWithPos or
' ShowDialogWithPos has also set mbSavePos. Derived forms must set Initialized after
' InitializeComponent, because until then DataBlock returns Nothing.
Imports eAgentur.Net.Tools
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Public Class frmManagedForm
    Implements IEAChanged

#Region "class data"

    ''' <summary>
    ''' Zero means no ID has been assigned yet; ObjectId fills it on first read, so the ID is only
    ''' drawn from mdForm when something asks for it.
    ''' </summary>
    Private mnId As Long = 0
    Private mbInitialized As Boolean = False
    Private mbUnregistered As Boolean = False
    Private moDataBlock As clDataBlock
    ''' <summary>
    ''' Set by ShowWithPos and ShowDialogWithPos; the debounced save action writes geometry only
    ''' when this and mbSizeInit are both True.
    ''' </summary>
    Protected mbSavePos As Boolean = False
    ''' <summary>
    ''' Becomes True at the end of Load, after the stored size and position have been restored, so
    ''' the debounced save stays inactive until then.
    ''' </summary>
    Private mbSizeInit As Boolean = False

    ''' <summary>
    ''' Owner passed to the Show*WithPos methods; the Closing handler reactivates it so focus
    ''' returns to the calling window.
    ''' </summary>
    Public OwnerForm As Form

    ''' <summary>
    ''' Used by CreateMetafile to make a control paint itself into the device context of an
    ''' off-screen bitmap.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(hWnd As HandleRef, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("User32.dll", EntryPoint:="GetFocus")>
    Public Shared Function GetFocus() As IntPtr
    End Function

#End Region ' class data

#Region "protected constructors"

    ''' <summary>
    ''' Manual start position leaves placement to the position loader, which runs in Load. The back
    ''' colour is reset to the style-sheet colour before the designer code runs.
    ''' </summary>
    Protected Sub New()
        Height = 10
        StartPosition = FormStartPosition.Manual
        DoubleBuffered = True
        ResetBackColor()

        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' MyClass.New has already run the parameterless constructor, which includes
    ''' InitializeComponent. This overload then stores the data block and registers the form with
    ''' mdForm, passing bAutoUnload.
    ''' </summary>
    Protected Sub New(ByVal oDataBlock As clDataBlock, Optional ByVal bAutoUnload As Boolean = False)
        MyClass.New()

        InitializeComponent()
        moDataBlock = oDataBlock
        mdForm.RegisterForm(Me, bAutoUnload)
    End Sub

#End Region ' protected constructors

#Region "custom properties"

    ''' <summary>
    ''' Together with ShouldSerializeBackColor and ResetBackColor, this makes the designer treat the
    ''' style-sheet colour as the default, so the colour is only serialized when it differs.
    ''' </summary>
    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Private Function ShouldSerializeBackColor() As Boolean
        Return Not Me.BackColor.Equals(DefaultBackColor)
    End Function

    Public Overrides Sub ResetBackColor()
        Me.BackColor = DefaultBackColor
    End Sub

    ''' <summary>
    ''' Reads clStyleSheet.BackColor on every access, so a reset picks up whatever colour the style
    ''' sheet holds at that moment.
    ''' </summary>
    Public Shared ReadOnly Property DefaultBackColor As Color
        Get
            Return clStyleSheet.BackColor
        End Get
    End Property

    ''' <summary>
    ''' The database name comes from DBAltName. If that is empty and ShowDBName is on, the actual
    ''' database name from the data block is used instead, or "" when there is no block. Example:
    ''' with DB "Kunden" and number 2, the title is "Kunden #2 " &amp; SoftwareName &amp; " " &amp;
    ''' strTitle. With number 1 it is "Kunden - " &amp; SoftwareName &amp; " " &amp; strTitle.
    ''' </summary>
    Protected Sub SetTitle(ByVal strTitle As String)
        Dim strDB As String = mdGlobals.Settings.DBProps.DBAltName.Value

        If String.IsNullOrEmpty(strDB) AndAlso mdGlobals.Settings.DBProps.ShowDBName.Value Then
            strDB = If(moDataBlock Is Nothing, "", moDataBlock.DataEngine.DBInfo.Database)
        End If

        Dim nTitleNr As Integer = GetTitleNr(strDB)
        Me.Text = BuildTitleWithNr(strDB, nTitleNr) & " " & strTitle
    End Sub

    Protected Sub SetIcon(ByVal strIcon As String)
        If Not String.IsNullOrEmpty(strIcon) Then
            Me.Icon = mdGlobals.IconStore.GetImageAsIcon(strIcon, 48)
        End If
    End Sub

    ''' <summary>
    ''' The "#n " tag appears only for numbers above 1. Otherwise a "- " separates the database from
    ''' the software name, and no separator is added when there is no database. Example: no DB and
    ''' number 3 gives "#3 " &amp; SoftwareName.
    ''' </summary>
    Private Shared Function BuildTitleWithNr(strDB As String, nTitleNr As Integer) As String
        Return If(mdTools.IsEmpty(strDB), "", strDB & " ") &
            If(nTitleNr > 1, "#" & nTitleNr & " ", If(mdTools.IsEmpty(strDB), "", "- ")) &
            mdGlobals.SoftwareName
    End Function

    ''' <summary>
    ''' Scans the main-window titles of all same-named processes in this session, including this
    ''' one. It picks the lowest n from 1 to 999 whose built title prefix appears in none of them,
    ''' matched with ContainsCI. The result is cached in the Static nNext for the whole process, so
    ''' later calls return it even for a different strDB. If every number is taken, nNext stays 0
    ''' and the next call scans again.
    ''' </summary>
    Private Shared Function GetTitleNr(strDB As String) As Integer
        Static nNext As Integer = 0

        If nNext = 0 Then
            Dim p As Process = Process.GetCurrentProcess
            Dim sysProcs = Process.GetProcessesByName(p.ProcessName).Where(Function(procObj) procObj.SessionId = p.SessionId)

            Dim arrTitles = (From pr In sysProcs Select pr.MainWindowTitle).ToArray

            For n As Integer = 1 To 999
                Dim strNew As String = BuildTitleWithNr(strDB, n)
                If Array.FindIndex(arrTitles, Function(x) x.ContainsCI(strNew)) < 0 Then
                    ' Wenn der Titel in keinem anderen Fenster vorkommt
                    nNext = n
                    Exit For
                End If
            Next
        End If
        Return nNext
    End Function

#End Region ' custom properties

    ''' <summary>
    ''' The shared search popup's PreProcessMessage gets each message first, except during shutdown;
    ''' when it returns True the form never sees the message.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If Not clSystemBoot.IsShuttingDown AndAlso ucPopupDropdownForm(Of ucSearchPopUp).Instance.PreProcessMessage(m) Then Return

        Try
            MyBase.WndProc(m)
        Catch ex As Exception
            ' Counts nested failures. Only the outermost exception opens the error dialog;
            ' exceptions raised again while that dialog pumps messages are just logged. The
            ' Finally block keeps the count balanced.
            Static nInTry As Integer = 0
            Try
                nInTry = nInTry + 1

                If nInTry = 1 Then
                    mdTools.ShowError(ex, mdGlobals._TF("Fehler in mdForm {0}", Me.Name), True)
                Else
                    mdLogger.LogException("mdForm.WndProc of " & Me.Name, ex)
                End If
            Finally
                nInTry = nInTry - 1
            End Try
        End Try
    End Sub

#Region "overrideable properties"

    ''' <summary>
    ''' Starts as True, so the DataBlock setter ignores every assignment until something sets
    ''' InDesignMode to False.
    ''' </summary>
    Private Shared sbDesignMode As Boolean = True

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Shared Property InDesignMode() As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return sbDesignMode
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set(ByVal Value As Boolean)
            sbDesignMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Before Initialized is set, the getter returns Nothing. If the form has no block of its own
    ''' and its top-level control is another managed form, it borrows that form's block and caches
    ''' it in moDataBlock.
    ''' </summary>
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property DataBlock() As clDataBlock
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            If Initialized Then
                If moDataBlock Is Nothing AndAlso TypeOf TopLevelControl Is frmManagedForm AndAlso TopLevelControl IsNot Me Then
                    moDataBlock = CType(TopLevelControl, frmManagedForm).DataBlock
                End If
                Return moDataBlock
            Else
                Return Nothing
            End If
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set(value As clDataBlock)
            If Not InDesignMode Then
                moDataBlock = value
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Initialized() As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return mbInitialized
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set(ByVal Value As Boolean)
            mbInitialized = Value
        End Set
    End Property

    ''' <summary>
    ''' Lazily fetched from mdForm.GetNextId on first read, then stable for the life of the form.
    ''' </summary>
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ObjectId() As Long
        Get
            If mnId = 0 Then
                mnId = mdForm.GetNextId()
            End If

            Return mnId
        End Get
    End Property


#End Region ' overrideable properties


#Region "Formular konfigurieren"

    ''' <summary>
    ''' Created on demand by Configuration from DataBlock, or replaced from XML by SetConfiguration.
    ''' Configuration stays Nothing while DataBlock is Nothing.
    ''' </summary>
    Dim mConfig As clFormConfig = Nothing

    Public ReadOnly Property Configuration As clFormConfig
        Get
            If mConfig Is Nothing AndAlso DataBlock IsNot Nothing Then
                mConfig = New clFormConfig(DataBlock, Me)
            End If

            Return mConfig
        End Get
    End Property

    Public Sub SetConfiguration(oConfig As System.Xml.Linq.XElement)
        mConfig = New clFormConfig(oConfig, Me)
    End Sub

    ''' <summary>
    ''' Reports only whether a configuration already exists; unlike Configuration, it never creates
    ''' one.
    ''' </summary>
    Public ReadOnly Property ConfigurationAvailable() As Boolean
        Get
            Return Not mConfig Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Read by the KeyDown handler. Escape closes the form only when this is True and the form has
    ''' no ParentForm.
    ''' </summary>
    Private _CloseOnEscape As Boolean = True
    Public Property CloseOnEscape() As Boolean
        Get
            Return _CloseOnEscape
        End Get
        Set(value As Boolean)
            _CloseOnEscape = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Embeds this form inside ctrParent through mdForm. Once embedded, the form has a ParentForm,
    ''' so Escape no longer closes it.
    ''' </summary>
    Public Sub LoadAsSubControl(ctrParent As Control, bFill As Boolean)
        mdForm.LoadSubControlToControl(Me, ctrParent, bFill)
    End Sub

    ''' <summary>
    ''' The order matters here. Size and position are restored first, then the splitter of a data
    ''' explorer form, then mbSizeInit is set, and theme styling runs last, only for non-system
    ''' themes.
    ''' </summary>
    Private Sub frmManagedForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DesignMode Then Return

        Static strMSGNotInitialized As String = "Error: Property 'Initialized' has not been set in the constructor of " & Me.GetType().ToString() & " after calling InitializeComponent()" & vbCrLf
        Static strMSGNeedInitialized As String = "Add the line 'Initialized = True' in the class constructor immediately after the call to InitializeComponent()" & vbCrLf & vbCrLf &
                                                 "Example:" & vbCrLf &
                                                 "   'This call is required by the Windows Form Designer." & vbCrLf &
                                                 "   InitializeComponent()" & vbCrLf &
                                                 "   Initialized = True" & vbCrLf & vbCrLf

        OnLoadSizeAndPos()

        ' Splitter restore needs the explorer control of the derived frmDataExplorerForm, so it is
        ' cast and handled after the size has been loaded.
        If TypeOf Me Is frmDataExplorerForm Then
            ' frmDataExplorerForm - Splitterposition abhängig vom MainForm Splitterposition laden
            ' die vorher den Splitter über das Formular initialiisert hat
            mdFormPosition.LoadSplitter(CType(Me, frmDataExplorerForm).DataExplorer)
        End If

        mbSizeInit = True

        If Not clTheme.IsSystemTheme() Then
            TraverseControls(Me)
        End If

    End Sub

    ''' <summary>
    ''' Recursive walk over child controls. Buttons, clear-and-timeout text boxes, data grid views
    ''' and fly grids are styled and not descended into; any other control with children is walked.
    ''' A caption-bar control passed in returns at once, so its whole subtree keeps its own styling.
    ''' </summary>
    Private Sub TraverseControls(control As Control)
        If TypeOf control Is ucStyledDataExplorerCaptionBarControls Then Return

        For Each ctl As Control In control.Controls
            If TypeOf ctl Is Button Then
                clTheme.Current.StyleButton(CType(ctl, Button))
                Continue For
            ElseIf TypeOf ctl Is ucTextBoxWithClearAndTimout Then
                CType(ctl, ucTextBoxWithClearAndTimout).Styling() ' Die Standardstyles von Textboxen werde im clStyleSheet angepasst
                Continue For
            ElseIf TypeOf ctl Is ucDataGridView Then
                clTheme.Current.StyleDataGridView(CType(ctl, ucDataGridView))
                Continue For
            ElseIf TypeOf ctl Is ucFlyGrid Then
                clTheme.Current.StyleFlyGrid(CType(ctl, ucFlyGrid))
                Continue For
            ElseIf ctl.HasChildren Then
                TraverseControls(ctl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hook for derived forms that place themselves differently; the default delegates to
    ''' mdFormPosition.
    ''' </summary>
    Public Overridable Sub OnLoadSizeAndPos()
        mdFormPosition.LoadSizeAndPos(Me)
    End Sub

#Region "Events"

    ''' <summary>
    ''' These events carry the interface events upward, so a form can act as a relay for the objects
    ''' it registers.
    ''' </summary>
    Public Event EA_KeyDown(eventSender As Object, eventArgs As KeyEventArgs) Implements IEAChanged.EA_KeyDown
    Public Event EA_Changed(Sender As Object, e As clRowData.clFieldData) Implements IEAChanged.EA_Changed
    Public Event LoadCompleted(sender As Object, e As EventArgs)
    Public Sub RaiseKeyDown(eventSender As Object, eventArgs As KeyEventArgs)
        RaiseEvent EA_KeyDown(eventSender, eventArgs)
    End Sub

    ''' <summary>
    ''' An ID of two or more characters is rewritten as TableID.Left(2) &amp; "000". Field data is
    ''' built only when a data block exists and the ID is at least four characters long. A
    ''' one-character ID is not rewritten and fails the length check, so listeners then receive
    ''' Nothing, as they do for an empty ID.
    ''' </summary>
    Public Sub RaiseChanged(Sender As Object, TableID As String)
        Dim fiData As clRowData.clFieldData = Nothing
        If mdTools.IsNotEmpty(TableID) AndAlso TableID.Length >= 2 Then TableID = TableID.Left(2) & "000"

        If DataBlock IsNot Nothing AndAlso mdTools.IsNotEmpty(TableID) AndAlso TableID.Length >= 4 Then
            fiData = New clRowData.clFieldData(FieldMap(TableID), DataBlock.GetFieldData(TableID))
        End If

        RaiseEvent EA_Changed(Sender, fiData)
    End Sub

    ''' <summary>
    ''' Overload that matches the EA_Changed signature; RegisterEvents binds to it.
    ''' </summary>
    Public Sub RaiseChanged(Sender As Object, e As clRowData.clFieldData)
        RaiseEvent EA_Changed(Sender, e)
    End Sub

    ''' <summary>
    ''' Forwards the child's key and change events through this form's own events. UnRegisterEvents
    ''' must be called with the same object to detach the handlers again.
    ''' </summary>
    Public Sub RegisterEvents(oObject As IEAChanged)
        AddHandler oObject.EA_KeyDown, AddressOf RaiseKeyDown
        AddHandler oObject.EA_Changed, AddressOf RaiseChanged
    End Sub

    Public Sub UnRegisterEvents(oObject As IEAChanged)
        RemoveHandler oObject.EA_KeyDown, AddressOf RaiseKeyDown
        RemoveHandler oObject.EA_Changed, AddressOf RaiseChanged
    End Sub
#End Region

    ''' <summary>
    ''' Derived forms must override both Fill overloads without calling the base, because the base
    ''' versions always throw.
    ''' </summary>
    Public Overridable Sub Fill(nMode As clDataBlock.enFillMode)

        Throw New mimevel.common.Exceptions.MimevelException("frmManagedForm.Fill nicht direkt aufrufen !!")

    End Sub

    Public Overridable Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)

        Throw New mimevel.common.Exceptions.MimevelException("frmManagedForm.Fill nicht direkt aufrufen !!")

    End Sub

    ''' <summary>
    ''' The key event is relayed first, so listeners see Escape and F1 before the form reacts to
    ''' them. Exceptions thrown by Close are logged and swallowed.
    ''' </summary>
    Private Sub frmManagedForm_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        RaiseKeyDown(sender, e)
        If e.KeyCode = Keys.F1 Then System.Windows.Forms.Help.ShowHelp(Me, "https://service.mimevel.com/help/" & mdGlobals.SoftwareName.ToLower())

        Try
            If CloseOnEscape AndAlso e.KeyCode = Keys.Escape AndAlso Me.ParentForm Is Nothing Then
                Me.Close()
                e.Handled = True
            End If
        Catch ex As Exception
            ' Workaround
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empty by default; derived forms put their save logic here, optionally joining the given save
    ''' session.
    ''' </summary>
    Public Overridable Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)

    End Sub

    ''' <summary>
    ''' Zeigt das Formular als Dialog, wobei die Positionen gespeichert und geladen werden sollen.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Overridable Function ShowDialogWithPos(parent As mdGlobals.clFormWrapper) As DialogResult
        ' Unwraps the wrapper; a Nothing wrapper becomes a dialog without an owner.
        Return ShowDialogWithPos(parent?.Form)
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Public Overridable Function ShowDialogWithPos(Optional parent As Form = Nothing) As DialogResult
        mbSavePos = True
        OwnerForm = parent

        If parent Is Nothing Then
            Return MyBase.ShowDialog()
        Else
            Return MyBase.ShowDialog(parent)
        End If
    End Function

    Public Overridable Sub ShowWithPos(parent As mdGlobals.clFormWrapper)
        ShowWithPos(parent?.Form)
    End Sub

    Public Overridable Sub ShowWithPos(Optional parent As Form = Nothing)
        ' Calls from other threads are re-invoked on the UI thread. Exceptions from Show are
        ' ignored, and a minimized form is restored and brought to the front even if it was
        ' already visible.
        If Me.InvokeRequired Then Me.Invoke(Sub() Me.ShowWithPos(parent)) : Return

        mbSavePos = True
        OwnerForm = parent
        Try
            ' Workaround
            If parent Is Nothing Then
                Show()
            Else
                Show(parent)
            End If
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try

        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal

        BringToFront()
    End Sub

    ''' <summary>
    ''' Moves and resizes all restart this one debouncer, created with 500 and a save action. The
    ''' action saves only when both mbSavePos and mbSizeInit are set.
    ''' </summary>
    Private ReadOnly moDeferredSaveSizeAndPos As New clDebouncer(500, Sub()
                                                                      If mbSavePos AndAlso mbSizeInit Then mdFormPosition.SaveSizeAndPos(Me)
                                                                  End Sub)
    Private Sub frmManagedForm_LocationChanged(sender As Object, e As EventArgs) Handles MyBase.LocationChanged
        moDeferredSaveSizeAndPos.Start()
    End Sub

    Private Sub frmManagedForm_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        moDeferredSaveSizeAndPos.Start()
    End Sub

    ''' <summary>
    ''' Returning the current display origin keeps a scrollable form where it is when a control gets
    ''' focus, instead of jumping to that control.
    ''' </summary>
    Protected Overrides Function ScrollToControl(activeControl As Control) As Point
        Return Me.DisplayRectangle.Location
    End Function

    Public Overridable Function DrawToMetafile() As Imaging.Metafile
        Return CreateMetafile(Me)
    End Function

    ''' <summary>
    ''' The control paints into a bitmap of its own size through SendMessage. That bitmap is drawn
    ''' into an EMF+ dual metafile bound to the control's screen context. Finally, the
    ''' enhanced-metafile handle is wrapped in a new Metafile that deletes the handle when disposed.
    ''' The result is a raster snapshot inside a metafile container.
    ''' </summary>
    Protected Shared Function CreateMetafile(ctl As Control) As Imaging.Metafile
        Dim bmp As New Bitmap(ctl.Width, ctl.Height)
        Dim hdc As IntPtr

        Using g As Graphics = Graphics.FromImage(bmp)
            hdc = g.GetHdc() 'get the Handle to the graphics device context
            SendMessage(New HandleRef(ctl, ctl.Handle), &H317, hdc, New IntPtr(&H3E)) 'Windows API Call
            g.ReleaseHdc(hdc)
        End Using

        Using g As Graphics = ctl.CreateGraphics()
            Dim mf As New Imaging.Metafile(g.GetHdc(), New RectangleF(0.0F, 0.0F, CSng(ctl.Width), CSng(ctl.Height)), Imaging.MetafileFrameUnit.Pixel, Imaging.EmfType.EmfPlusDual)

            Using ig As Graphics = Graphics.FromImage(mf)
                ig.DrawImage(bmp, 0, 0, ctl.Width, ctl.Height)
            End Using

            g.ReleaseHdc()
            Dim hdhm As IntPtr = mf.GetHenhmetafile

            Return New Imaging.Metafile(hdhm, True)
        End Using
    End Function

    ''' <summary>
    ''' The first non-Nothing array among arrOptions, buttons, Options and other_buttons is passed
    ''' on. For example, if only buttons is given, buttons is used.
    ''' </summary>
    Public Function ShowInfo(strTitle As String, strMainMessage As String, Optional strSubMessage As String = Nothing, Optional strDetails As String = Nothing, Optional arrOptions() As String = Nothing,
                             Optional buttons() As String = Nothing, Optional Options() As String = Nothing, Optional other_buttons() As String = Nothing) As Integer
        Return mdTools.ShowInfo(Me, strTitle, strMainMessage, strSubMessage, strDetails, If(arrOptions, If(buttons, If(Options, other_buttons))))
    End Function

    Public Function ShowInfo(strTitle As String, strMainMessage As String, strSubMessage As String, strDetails As String, ParamArray arrOptionList() As String) As Integer
        Return mdTools.ShowInfo(Me, strTitle, strMainMessage, strSubMessage, strDetails, arrOptionList)
    End Function

    Public Function Ask(strTitle As String, strMainMessage As String, ParamArray arrOptions() As mdGlobals._TextWithValue) As Integer
        Return mdTools.Ask(Me, strTitle, strMainMessage, arrOptions)
    End Function

    ''' <summary>
    ''' DoEvents lets pending painting and messages finish before LoadCompleted tells listeners the
    ''' form is ready.
    ''' </summary>
    Private Sub frmManagedForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Application.DoEvents()

        RaiseEvent LoadCompleted(Me, e)
    End Sub

    Public Sub DisableInput()
        SetInput(False)
    End Sub

    Public Sub EnableInput()
        SetInput(True)
    End Sub

    ''' <summary>
    ''' Calls from other threads are marshalled to the UI thread, and Enabled is only assigned when
    ''' it would actually change.
    ''' </summary>
    Private Sub SetInput(bEnable As Boolean)

        If Me.InvokeRequired Then Me.Invoke(Sub() Me.SetInput(bEnable)) : Return

        If Me.Enabled <> bEnable Then
            Me.Enabled = bEnable
        End If
    End Sub

    ''' <summary>
    ''' Focus goes to the remembered owner, or else to the form FindLastForm returns, unless that is
    ''' this form. Errors are logged and ignored so closing always continues.
    ''' </summary>
    Private Sub frmManagedForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            If OwnerForm IsNot Nothing Then
                ActivateForm(OwnerForm)
            Else
                Dim frmNext As Form = FindLastForm()
                If frmNext Is Nothing OrElse frmNext Is Me Then Return

                ActivateForm(frmNext)
            End If
        Catch ex As Exception
            ' Workaround
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the metafile snapshot when called. Size later decides the page orientation. The
    ''' [date], [page] and [totalpages] placeholders in the footer are filled in per page by
    ''' FormatHeaderAndFooter.
    ''' </summary>
    Public Overridable Function GetPrintInfo() As clPrintInfo

        Dim printInfo As New clPrintInfo()
        printInfo.mf = DrawToMetafile()
        printInfo.currentPage = 0
        printInfo.Size = Size
        printInfo.Header = mdGlobals.SoftwareName _
            & " - " & mdGlobals.Settings.Database
        printInfo.Header &= " - " & Text
        printInfo.Footer = "[date] - Seite [page] von [totalpages]"

        Return printInfo

    End Function


    Dim printDlg As PrintDialog = Nothing
    Dim printInfo As clPrintInfo

    ''' <summary>
    ''' printInfo is a field because the page handlers read and update it during printing. The
    ''' preview dialog is created once and reused on later calls. The page is landscape when the
    ''' form is wider than tall; for example, 800x600 prints landscape. After printing or preview,
    ''' the handlers are removed and the metafile is disposed.
    ''' </summary>
    Sub DoPrintAndPreview(preview As Boolean) ' True: Preview, False: Printing
        Try

            printInfo = GetPrintInfo() ' this line is needed because of memory leaks.

            printDlg = New PrintDialog() 'show dialog thingy
            printDlg.AllowCurrentPage = False
            printDlg.ShowHelp = True

            Dim psDocument As PrintDocument = New PrintDocument() 'create a printdoc
            'DEBT: the app just takes a screenshot and prints it like an image. Scaling is kinda non existent.
            psDocument.DefaultPageSettings.Margins = New Drawing.Printing.Margins(30, 30, 50, 50)
            psDocument.DefaultPageSettings.Landscape = If(printInfo.Size.Width > printInfo.Size.Height, True, False) 'set proper orientation

            'add event handlers
            AddHandler psDocument.PrintPage, New PrintPageEventHandler(AddressOf Me.printMetafile)
            AddHandler psDocument.BeginPrint, New PrintEventHandler(AddressOf Me.beginPrintMetafile)

            'show dialog/preview and print if needed
            If preview Then
                If Me.previewDlg Is Nothing Then Me.previewDlg = New frmPrintPreviewDialog() ' we need to initialise the dialog because of memory leaks

                previewDlg.Document = psDocument 'set doc
                previewDlg.ShowDialog(Me)
            Else
                If printDlg Is Nothing Then printDlg = New PrintDialog() ' we need to initialise the dialog because of memory leaks

                printDlg.Document = psDocument
                If printDlg.ShowDialog(Me) <> DialogResult.OK Then Return
                psDocument.Print()
            End If

            'remove event handlers
            RemoveHandler psDocument.PrintPage, New PrintPageEventHandler(AddressOf Me.printMetafile)
            RemoveHandler psDocument.BeginPrint, New PrintEventHandler(AddressOf Me.beginPrintMetafile)

            'cleanup
            psDocument = Nothing
            printInfo.Dispose() ' Yes this kind of "disposing" is bad style but neccessary because of memory leaks somewhere in it.
            ' This dispose releases the problem.


        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    'mandatory for printMetafile
    Private Sub beginPrintMetafile(ByVal sender As Object, ByVal e As Printing.PrintEventArgs)
        ' Resets the page counter at the start of every print run, so each preview render or real
        ' print starts again at page 0.
        printInfo.currentPage = 0
    End Sub

    Dim previewDlg As frmPrintPreviewDialog = Nothing
    'the heart of it all, always uses the first available printer return true if there are more pages to print
    Public Sub printMetafile(ByVal printSender As Object, ByVal e As Drawing.Printing.PrintPageEventArgs)
        ' Each page shows a horizontal strip of the metafile whose aspect ratio matches the margin
        ' box. For example, a metafile 800 wide and a margin box of 750x1000 give 800*1000/750 =
        ' 1066.67, stored as 1067. Page n takes the rows from n*1067 and stretches them into the
        ' margin box.
        Dim printAreaHeight As Integer = printInfo.mf.Width * e.MarginBounds.Height / e.MarginBounds.Width
        Dim DrawRect As New Rectangle(0, printAreaHeight * printInfo.currentPage, printInfo.mf.Width, printAreaHeight)
        Dim d As Rectangle = e.MarginBounds
        ' Integer division with a 5-pixel allowance. For example, a height of 2500 and a strip of
        ' 1067 give (2500+1062)\1067 = 3 pages.
        printInfo.expectedTotalNumberOfPages = (printInfo.mf.Height + printAreaHeight - 5) \ printAreaHeight

        e.Graphics.DrawImage(printInfo.mf, d, DrawRect, GraphicsUnit.Pixel)

        'Print header and footer if set
        If (printInfo.Header <> "") Then
            ' The header goes in the band between the page top and 5 pixels above the margin box,
            ' bottom-aligned and left-aligned.
            Dim d2 As Rectangle = Rectangle.FromLTRB(e.MarginBounds.Left, e.PageBounds.Top, e.MarginBounds.Right, e.MarginBounds.Top - 5)
            Dim sf As New StringFormat()
            sf.LineAlignment = StringAlignment.Far
            sf.Alignment = StringAlignment.Near

            e.Graphics.DrawString(FormatHeaderAndFooter(printInfo.Header, printInfo), Drawing.SystemFonts.DefaultFont, Drawing.Brushes.Black, d2, sf)
        End If

        If (printInfo.Footer <> "") Then
            ' The footer goes in the band from 5 pixels below the margin box to the page bottom,
            ' top-aligned and right-aligned.
            Dim d3 As Rectangle = Rectangle.FromLTRB(e.MarginBounds.Left, e.MarginBounds.Bottom + 5, e.MarginBounds.Right, e.PageBounds.Bottom)
            Dim sf As New StringFormat()
            sf.LineAlignment = StringAlignment.Near
            sf.Alignment = StringAlignment.Far

            e.Graphics.DrawString(FormatHeaderAndFooter(printInfo.Footer, printInfo), Drawing.SystemFonts.DefaultFont, Drawing.Brushes.Black, d3, sf)
        End If

        ' More pages follow while the metafile extends past the end of the current strip. With
        ' 2500 and 1067, pages 0 and 1 continue, because 2500 > 1067 and 2500 > 2134, and page 2
        ' stops. The counter is advanced after drawing.
        e.HasMorePages = IIf(printInfo.mf.Height > printAreaHeight * (printInfo.currentPage + 1), True, False)
        printInfo.currentPage += 1

    End Sub

    ''' <summary>
    ''' The page number is currentPage + 1 because the counter is only incremented after a page is
    ''' drawn. On the first page of three, "[page] von [totalpages]" becomes "1 von 3".
    ''' </summary>
    Private Shared Function FormatHeaderAndFooter(input As String, printInfo As clPrintInfo) As String
        Return input.Replace("[date]", Date.Now.Date.ToShortDateString) _
               .Replace("[page]", (printInfo.currentPage + 1).ToString) _
               .Replace("[totalpages]", printInfo.expectedTotalNumberOfPages.ToString)
    End Function

    ''' <summary>
    ''' Carries the snapshot and per-run page state between GetPrintInfo and the print handlers.
    ''' Dispose releases the metafile and sets it to Nothing, so a second call only suppresses
    ''' finalization.
    ''' </summary>
    Public Class clPrintInfo
        Implements IDisposable

        Public mf As Imaging.Metafile
        Public currentPage As Integer
        Public expectedTotalNumberOfPages As Integer
        Public Header As String
        Public Footer As String
        Public Size As Size

        Public Sub Dispose() Implements IDisposable.Dispose
            If mf IsNot Nothing Then mf.Dispose()
            mf = Nothing
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Tab navigation goes through clWindowlessFocusHelper, starting at the active control, with
    ''' tab-stop-only, nested and wrap all set to True.
    ''' </summary>
    Protected Overrides Function ProcessTabKey(forward As Boolean) As Boolean
        Return clWindowlessFocusHelper.SelectNextControlImpl(Me, Me.ActiveControl, forward, True, True, True)
    End Function

    ''' <summary>
    ''' Same helper as Tab navigation, but it starts from the given control rather than the active
    ''' one.
    ''' </summary>
    Public Overloads Function SelectNextControl(ctl As Control, forward As Boolean, tabStopOnly As Boolean, nested As Boolean, wrap As Boolean) As Boolean
        Return clWindowlessFocusHelper.SelectNextControlImpl(Me, ctl, forward, Me.TabStop, nested, wrap)
    End Function

End Class
