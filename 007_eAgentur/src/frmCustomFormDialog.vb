' Shows a dialog that hosts one ucCustomForm control. The control is built from custom form XML,
' which is either passed in directly or looked up by template ID, and the dialog sizes itself to
' fit that control within the screen's working area. The constructor resolves the XML and the form
' name, then calls InitializeControls. That method creates the control, takes the window icon from
' the XML, optionally adds OK/Cancel and Save buttons, and fits the client area through InitSize.
' ShowAndFill loads and fills the row, then shows the dialog. OnFormClosing copies the control's
' data into moControlData and moFieldData, so callers can still read it after the dialog has
' closed.
Imports System.Xml.Linq

Partial Public Class frmCustomFormDialog
    Inherits frmManagedForm
    ''' <summary>
    ''' Unscaled padding below the lowest button when the needed height is computed; it is also
    ''' added to the Save button's width and to the distance OK/Cancel move left.
    ''' </summary>
    Private Const nBottomMargin As Integer = 10
    ''' <summary>
    ''' Unscaled gap between the custom form and the buttons, also added to each button's height.
    ''' </summary>
    Private Const nCustomFormButtonMargin As Integer = 3
    ''' <summary>
    ''' OnFormClosing clears and refills this same instance, so a dictionary obtained earlier from
    ''' GetControlData also sees the values gathered on close.
    ''' </summary>
    Private moControlData As New Dictionary(Of String, Object)
    ''' <summary>
    ''' OnFormClosing replaces this list with a new one, so a reference taken before closing keeps
    ''' the old contents.
    ''' </summary>
    Private moFieldData As New List(Of eAgentur.clRowData.clFieldData)
    ''' <summary>
    ''' Resolved form name; ShowAndFill compares it to find an already open dialog of the same
    ''' custom form.
    ''' </summary>
    Public CustomForm As String

    Private moDataBlock As clDataBlock

    ''' <summary>
    ''' Set to True by _AddOkCancel and used as its guard, so the buttons are added at most once;
    ''' _AddSaveButton reads it to decide whether to move OK/Cancel.
    ''' </summary>
    Public ShowOKCancel As Boolean = False
    ''' <summary>
    ''' Set to True by _AddSaveButton, which then refuses to add a second Save button.
    ''' </summary>
    Public ShowSaveButton As Boolean = False
    ''' <summary> Aus dem Konstruktor: ShowAndFill zeigt den Dialog immer modal.</summary>
    Private mbModal As Boolean = False
    ''' <summary> Aus dem Konstruktor: ShowAndFill öffnet die Form auch, wenn dieselbe Form schon offen ist.</summary>
    Private mbAllowMultipleAdd As Boolean = False

    ''' <summary>
    ''' strCFTemplateID is either XML text starting with "&lt;xml" or the name of a stored custom
    ''' form. moCF is created inside InitializeControls, so ReadOnly can only be set after that
    ''' call.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strCFTemplateID As String, strTitle As String, Optional strInitTag As String = "", Optional bShowOKCancel As Boolean = False, Optional bShowLogButton As Boolean = False, Optional IconName As String = Nothing, Optional bReadOnly As Boolean = False, Optional bShowSaveButton As Boolean = False, Optional bModal As Boolean = False, Optional Help As Boolean = False, Optional allowMultipleAdd As Boolean = False)
        MyBase.New(oDataBlock, True)

        moDataBlock = oDataBlock
        Dim strCustomFormName As String = strCFTemplateID

        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font

        Dim strXML As String = Nothing

        If strCustomFormName.StartsWithCI("<xml") Then
            strXML = strCustomFormName
            ' Inline XML has no name of its own, so one is built from the text's hash. Math.Abs
            ' avoids a minus sign, and the same XML text within one run gives the same name, so
            ' ShowAndFill treats two such dialogs as the same form.
            strCustomFormName = "TempCustomForm_" & Math.Abs(strXML.GetHashCode)
        Else
            ' If no stored form is found, strXML stays Nothing and the ID is kept as the name;
            ' InitializeControls then skips the icon lookup.
            Dim oLoadedCustomForm As clCustomForm.clCustomFormInfo = GetCustomForm(oDataBlock, strCustomFormName)
            If (oLoadedCustomForm IsNot Nothing) Then
                strXML = oLoadedCustomForm.XML
                strCustomFormName = oLoadedCustomForm.RealName
            End If
        End If

        Me.CustomForm = strCustomFormName

        SetTitle(strTitle)

        SetIcon(IconName)
        ' Appending the form name gives each custom form its own Name for this window.
        Me.Name = Me.Name & "_" & strCustomFormName

        Me.Initialized = True

        InitializeControls(strXML, strCustomFormName, strInitTag, bShowOKCancel, bShowLogButton, bShowSaveButton)
        moCF.ReadOnly = bReadOnly
        mbModal = bModal
        Me.HelpButton = Help
        mbAllowMultipleAdd = allowMultipleAdd
    End Sub

    ''' <summary>
    ''' The progress indicator is shown only while data is loaded and filled, and it is disposed
    ''' before the dialog appears. Without oRI, only descriptions and lists are filled. A non-modal
    ''' show always returns OK.
    ''' </summary>
    Public Overridable Function ShowAndFill(Optional oRI As clRowIdentifier = Nothing, Optional bModal As Boolean = False, Optional oControlData As Dictionary(Of String, Object) = Nothing, Optional ParentWindow As Form = Nothing) As DialogResult
        Using New frmIndeterminatedProgress(ParentWindow)
            If oRI IsNot Nothing Then
                ' For table "20" with a key, the contract's customer row is fetched into the
                ' DataBlock before the row itself is loaded.
                If oRI.Table.TableID = "20" AndAlso IsNotEmpty(oRI.Key) Then
                    Dim oContract As New clContract(DataBlock, oRI.Key, oRI.Owner)
                    DataBlock.GetRow(oContract.GetCustomer.Identifier, True, False)
                End If
                DataBlock.GetRow(oRI)
                moCF.Fill(clDataBlock.enFillMode.enFillAll, oRI, oControlData)
            Else
                moCF.Fill(clDataBlock.enFillMode.enFillDescAndLists)
            End If
        End Using
        ' Either the bModal argument here or the one stored by the constructor forces a modal
        ' show.
        If bModal OrElse mbModal Then
            Return Me.ShowDialogWithPos(ParentWindow)
        Else
            ' Without allowMultipleAdd an open dialog of the same custom form is brought to the front instead of adding a second one.
            Dim frmOpen As frmCustomFormDialog = If(mbAllowMultipleAdd, Nothing, Application.OpenForms.OfType(Of frmCustomFormDialog)().FirstOrDefault(Function(f) f IsNot Me AndAlso f.CustomForm = CustomForm))
            ' The already open dialog is activated instead and OK is returned; this new instance
            ' is never shown.
            If frmOpen IsNot Nothing Then frmOpen.ShowWithPos(ParentWindow) : Return DialogResult.OK
            Me.ShowWithPos(ParentWindow)
            Return DialogResult.OK
        End If
    End Function

    ''' <summary>
    ''' Saving is delegated to the hosted control and passes the caller's save session along.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        moCF.InvokeSave(, oSaveSession)
    End Sub
    Public Function GetControlData() As Dictionary(Of String, Object)
        Return Me.moControlData
    End Function
    Public Function GetFieldData() As List(Of eAgentur.clRowData.clFieldData)
        Return Me.moFieldData
    End Function

    ''' <summary>
    ''' strCustomForm holds the XML text itself, not a name. Layout stays suspended until all
    ''' controls and sizes are set.
    ''' </summary>
    Private Sub InitializeControls(strCustomForm As String, strCustomFormName As String, strInitTag As String, bShowOKCancel As Boolean, bShowLogButton As Boolean, bShowSaveButton As Boolean)
        moCF = New ucCustomForm(moDataBlock)
        SuspendLayout()
        ' 
        ' ctrCF
        ' 
        moCF.Name = "ctrCF"
        moCF.Tag = strInitTag
        moCF.ShowLogButton = bShowLogButton

        moCF.TabIndex = 0
        moCF.Location = New System.Drawing.Point(0, 0)

        moCF.AutoScaleMode = AutoScaleMode.Font
        moCF.LoadXML(strCustomForm, strCustomFormName)
        Me.Controls.Add(moCF)

        Try
            If IsNotEmpty(strCustomForm) Then
                ' The Icon attribute reads "name" or "name,size". For example, "abc,24" loads icon
                ' abc at size 24, while "abc" uses size 32. Invalid XML or a non-numeric size is
                ' caught below, and the default icon stays.
                Dim arrIcon() As String = MakeText(XDocument.Parse(strCustomForm)...<xml>.@Icon).Split(","c)
                If IsNotEmpty(arrIcon(0)) Then
                    Dim oIconStore As New clIconStore()
                    Me.Icon = oIconStore.GetImageAsIcon(arrIcon(0), If(arrIcon.Length > 1, Integer.Parse(arrIcon(1)), 32))
                End If
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

        ' The height starts as the control's scaled design height. Each button helper returns its
        ' bottom edge plus a margin, or 0 if it added nothing, and the larger value wins.
        Dim nNewBottom As Integer = GetAutoScaledY(moCF.NeededDesignSize.Height)

        If bShowOKCancel Then
            nNewBottom = Max(nNewBottom, _AddOkCancel())
        End If

        If bShowSaveButton Then
            nNewBottom = Max(nNewBottom, _AddSaveButton())
        End If
        InitSize(nNewBottom)
        ResumeLayout(True)
        PerformLayout()

        ' Once layout has run, each button keeps its X position but is moved to sit directly at
        ' the control's current bottom edge.
        For Each oButton As MimevelControlsButton In Controls.OfType(Of MimevelControlsButton)
            oButton.Location = New System.Drawing.Point(oButton.Location.X, moCF.Height)
        Next
    End Sub

    Private Sub InitSize(nNewBottom As Integer)
        ' The width comes from the control's scaled design width. SetClientSize clamps both
        ' dimensions to the screen and returns the anchors that still apply.
        Dim AnchorCF As AnchorStyles = SetClientSize(New Size(GetAutoScaledX(moCF.NeededDesignSize.Width), nNewBottom))

        ' Buttons take only the Right and Bottom parts of that anchor, so they follow the
        ' bottom-right corner only in the directions where the dialog was not clamped; otherwise
        ' they stay put.
        Dim AnchorButton As AnchorStyles = 0
        AnchorButton = AnchorButton Or (AnchorCF And AnchorStyles.Right)
        AnchorButton = AnchorButton Or (AnchorCF And AnchorStyles.Bottom)
        For Each oMimevelControlsButton As MimevelControlsButton In Controls.OfType(Of MimevelControlsButton)
            oMimevelControlsButton.Anchor = AnchorButton
        Next

        moCF.Anchor = AnchorCF

        ' When scrolling is active, the minimum scroll height makes the whole needed height
        ' reachable.
        If AutoScroll AndAlso VerticalScroll.Maximum < nNewBottom Then
            AutoScrollMinSize = New Size(0, nNewBottom)
        End If
    End Sub
    Protected Overrides Sub ScaleCore(x As Single, y As Single)
        MyBase.ScaleCore(x, y)
    End Sub


    ''' <summary>
    ''' The available height is the screen's working area minus the scroll bar, caption and borders,
    ''' converted back from scaled units. If the request is larger, it is clamped and AutoScroll is
    ''' switched on; if not, the Bottom anchor is added so the control stretches with the form. For
    ''' example, a request 1200 high on a limit of 1000 becomes 1000, with scrolling on. Width works
    ''' the same way with the Right anchor. AutoScroll is never switched back off here.
    ''' </summary>
    Private Function SetClientSize(size As Size) As AnchorStyles
        Dim Anchor As AnchorStyles = AnchorStyles.Top Or AnchorStyles.Left

        Dim oScreen As Screen = Screen.FromControl(Me)

        Dim h As Integer = GetAutoScaleRevertedY(oScreen.WorkingArea.Height - SystemInformation.HorizontalScrollBarArrowWidth - SystemInformation.CaptionHeight - SystemInformation.BorderSize.Width * 2)

        If size.Height > h Then
            size.Height = h
            AutoScroll = True
        Else
            Anchor = Anchor Or AnchorStyles.Bottom
        End If

        Dim w As Integer = GetAutoScaleRevertedX(oScreen.WorkingArea.Width - SystemInformation.VerticalScrollBarWidth - SystemInformation.BorderSize.Height * 2)
        If size.Width > w Then
            size.Width = w
            AutoScroll = True
        Else
            Anchor = Anchor Or AnchorStyles.Right
        End If

        If AutoScroll Then
            ' A scrolling dialog is at least one screen dimension in size, so it is moved to the
            ' top-left corner of the screen.
            Me.Location = New Point(0, 0)
        End If

        ClientSize = size
        Return Anchor
    End Function

    ''' <summary>
    ''' Lets callers add OK/Cancel after construction and then recomputes the size.
    ''' </summary>
    Public Sub AddOkCancel()
        Dim nNewBottom As Integer = moCF.NeededDesignSize.Height
        nNewBottom = Max(nNewBottom, _AddOkCancel)
        InitSize(nNewBottom)
    End Sub

    Private Function _AddOkCancel() As Integer
        ' Returns 0 if the buttons already exist, so the caller's Max keeps its own height.
        If ShowOKCancel = False Then
            ShowOKCancel = True

            Dim oCustomFormButtonOK As New ucCustomFormButton
            oCustomFormButtonOK.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            oCustomFormButtonOK.DialogResult = DialogResult.OK
            oCustomFormButtonOK.Text = "OK"
            oCustomFormButtonOK.Size = GetAutoScaled(New Size(oCustomFormButtonOK.Size.Width, oCustomFormButtonOK.Size.Height + nCustomFormButtonMargin))
            ' Offsets are measured from the control's right and bottom edges before scaling. At
            ' scale 1, with a control 500 wide and 300 high, OK lands at (324, 303) and Cancel at
            ' (404, 303).
            Dim nAutoScaledOffset As Point = GetAutoScaled(New Point(-176, nCustomFormButtonMargin))
            oCustomFormButtonOK.Location = New System.Drawing.Point(moCF.Width + nAutoScaledOffset.X, moCF.Height + nAutoScaledOffset.Y)
            AddHandler oCustomFormButtonOK.Click,
                Sub()
                    ' A modal dialog closes through the button's DialogResult; a non-modal one has
                    ' to be closed explicitly.
                    If Not Modal Then Close()
                End Sub


            Dim oCustomFormButtonCancel As New ucCustomFormButton
            oCustomFormButtonCancel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            oCustomFormButtonCancel.DialogResult = DialogResult.Cancel
            oCustomFormButtonCancel.Text = "Abbrechen"
            oCustomFormButtonCancel.Size = GetAutoScaled(New Size(oCustomFormButtonCancel.Size.Width, oCustomFormButtonCancel.Size.Height + nCustomFormButtonMargin))
            nAutoScaledOffset = GetAutoScaled(New Point(-96, nCustomFormButtonMargin))
            oCustomFormButtonCancel.Location = New System.Drawing.Point(moCF.Width + nAutoScaledOffset.X, moCF.Height + nAutoScaledOffset.Y)
            AddHandler oCustomFormButtonCancel.Click,
                Sub()
                    If Not Modal Then Close()
                End Sub
            ' Escape triggers this button.
            CancelButton = oCustomFormButtonCancel

            Me.Controls.AddRange(New System.Windows.Forms.Control() {oCustomFormButtonOK, oCustomFormButtonCancel})
            ' Returned as the client height needed to show the buttons.
            Return oCustomFormButtonOK.Bottom + GetAutoScaledY(nBottomMargin)
        Else
            Return 0
        End If
    End Function

    Public Sub AddSaveButton()
        Dim nNewBottom As Integer = moCF.NeededDesignSize.Height
        nNewBottom = Max(nNewBottom, _AddSaveButton)
        InitSize(nNewBottom)
    End Sub

    Private Function _AddSaveButton() As Integer
        If Not ShowSaveButton Then
            Dim oCustomFormButtonSave As New ucCustomFormPictureButton
            oCustomFormButtonSave.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            oCustomFormButtonSave.DialogResult = DialogResult.None
            oCustomFormButtonSave.Text = _T("Speichern")
            oCustomFormButtonSave.Picture = "save,16"
            Dim nBtnOrgWidth As Integer = oCustomFormButtonSave.Size.Width
            oCustomFormButtonSave.Size = GetAutoScaled(New Size(oCustomFormButtonSave.Size.Width + nBottomMargin, oCustomFormButtonSave.Size.Height + nCustomFormButtonMargin))
            ' Save takes Cancel's slot at -96. If OK/Cancel exist, both move left by Save's
            ' unscaled width plus the margin and line up with Save's top edge.
            Dim nAutoScaledOffset As Point = GetAutoScaled(New Point(-96, nCustomFormButtonMargin))
            oCustomFormButtonSave.Location = New System.Drawing.Point(moCF.Width + nAutoScaledOffset.X, moCF.Height + nAutoScaledOffset.Y)

            If ShowOKCancel Then
                Dim oButtonOK = (From oButton As MimevelControlsButton In Me.Controls.OfType(Of MimevelControlsButton)() Where oButton.DialogResult = DialogResult.OK).FirstOrDefault
                If oButtonOK IsNot Nothing Then
                    oButtonOK.Location = New Point(oButtonOK.Location.X - GetAutoScaledX(nBtnOrgWidth + nBottomMargin), oCustomFormButtonSave.Location.Y)
                End If

                Dim oButtonCancel = (From oButton As MimevelControlsButton In Me.Controls.OfType(Of MimevelControlsButton)() Where oButton.DialogResult = DialogResult.Cancel).FirstOrDefault
                If oButtonCancel IsNot Nothing Then
                    oButtonCancel.Location = New Point(oButtonCancel.Location.X - GetAutoScaledX(nBtnOrgWidth + nBottomMargin), oCustomFormButtonSave.Location.Y)
                End If
            End If

            ' DialogResult.None keeps the dialog open. After saving, the control is refilled from
            ' its current FillBase so the display shows the stored state.
            AddHandler oCustomFormButtonSave.Click,
                Sub()
                    Using New clHourglass(Me)
                        moCF.InvokeSave()
                        moCF.Fill(clDataBlock.enFillMode.enFillAll, moCF.FillBase)
                    End Using
                End Sub

            Me.Controls.AddRange(New System.Windows.Forms.Control() {oCustomFormButtonSave})
            Me.ShowSaveButton = True
            Return oCustomFormButtonSave.Bottom + GetAutoScaledY(nBottomMargin)
        Else
            Return 0
        End If
    End Function
    Protected Overrides Sub OnControlAdded(e As System.Windows.Forms.ControlEventArgs)
        MyBase.OnControlAdded(e)
    End Sub
    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Controls are translated after the base load, once all buttons exist.
        TranslateControl(Me)

    End Sub

    ''' <summary>
    ''' When the control agrees to close, its data is copied out for GetControlData and
    ''' GetFieldData. Otherwise the close is cancelled and CloseNotified is reset, so the next close
    ''' attempt asks again.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        Try
            If moCF.NotifyClose Then
                Dim oControlData As Dictionary(Of String, Object) = moCF.GatherControlDataByName()
                moControlData.Clear()
                For Each oKeyValue As KeyValuePair(Of String, Object) In oControlData
                    moControlData.Add(oKeyValue.Key, oKeyValue.Value)
                Next

                moFieldData = eAgentur.clDataBlock.GatherControlDataForUpdate(moCF.ControlsInternal)
            Else
                e.Cancel = True
                moCF.CloseNotified = False
            End If
        Catch ex As Exception
            ' A validation error while cancelling is ignored, and the dialog closes without
            ' gathering any data.
            If Me.DialogResult = DialogResult.Cancel AndAlso TypeOf ex Is ControlValidationException Then
                Exit Sub
            End If
            ShowError(Me.ParentForm, ex)
            ' Other errors are shown first; a validation error also keeps the dialog open.
            If TypeOf ex Is ControlValidationException Then
                e.Cancel = True
                moCF.CloseNotified = False
            End If
        End Try
    End Sub


    Public Function FillBase() As clRowIdentifier
        ' Row identifier the control was last filled from.
        Return moCF.FillBase
    End Function
    Public Function GetFieldData(strNameOrFieldID As String) As Object
        ' Reads the current value from the hosted control, not from the list stored on close.
        Return moCF.GetFieldData(strNameOrFieldID)
    End Function
End Class
