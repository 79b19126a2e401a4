' Runs an in-place form designer that moves the children of a live control onto a design surface,
' lets the user edit them, and writes the result back. Setting DesignMode to True clones
' DesignedControl's properties and child controls onto the surface's root form and lays the
' surface view over the original; setting it back clones everything from the root form into
' DesignedControl again, disposing the source controls each time. Only the names in
' AllowedCtrlProperties are copied, and that same list, wrapped in a per-clone type descriptor, is
' what the property grid shows. Selection changes drive the property grid, the designer verb links
' and the field list, while edits, moves, additions and removals all end in Dirty. Copy and paste,
' delete, align, same size, keyboard nudging and an automatic row and column layout all work on
' the current selection through the selection service.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design

Public Class clCustomFormDesigner
  Inherits ucManagedControl

  Private WithEvents moSelection As ISelectionService
  Private WithEvents moDesignerHost As IDesignerHost
  Private WithEvents moDesignSurface As clCustomFormDesignerSurface

  ''' <summary>
  ''' Must be set, with a non-null Parent, before DesignMode becomes True; StopDesign sets it back
  ''' to Nothing.
  ''' </summary>
  Public DesignedControl As Control
  ''' <summary>
  ''' Property names copied between original and clone and shown in the grid; with the default empty
  ''' array nothing is copied and the grid shows no properties.
  ''' </summary>
  Public AllowedCtrlProperties() As String = {}
  ''' <summary>
  ''' Keyed by the clone control; only controls found here get a descriptor in the property grid
  ''' when selected. Clean replaces the dictionary, and an entry is added once per clone, never
  ''' updated.
  ''' </summary>
  Private moCustomTypeDescriptors As Dictionary(Of Control, clCustomFormTypeDescriptor)
  Private mbDesignMode As Boolean = False

  Public Event SelectionChanged()

  Private WithEvents moDesignerView As Control

  Private WithEvents moRootForm As Form

  ''' <summary>
  ''' Tracks the primary selection so its move and resize handlers can be detached when the
  ''' selection changes.
  ''' </summary>
  Public SelectedControl As Control

  '
  ' HIER: Copy&Paste
  '
  Private moCopyBuffer As New List(Of Control)

  Public Sub New()
    ' Sets up the descriptor dictionary so CloneControlProperties can use it before any design
    ' session.
    Clean()
  End Sub

  Public Property DesignMode As Boolean
    Set(value As Boolean)
      Dim oldValue As Boolean = mbDesignMode
      mbDesignMode = value
      ' StartDesign runs only on a False-to-True change; any other assignment goes to StopDesign,
      ' which returns at once while no root form exists.
      If value AndAlso oldValue = False Then
        StartDesign()
      Else
        StopDesign()
      End If
    End Set
    Get
      Return mbDesignMode
    End Get
  End Property

  Private Sub StartDesign()
    moDesignSurface = New clCustomFormDesignerSurface
    moDesignerView = moDesignSurface.View
    ' The view is given the designed control's size so that, once brought to front in the same
    ' parent, it exactly covers the original.
    moDesignerView.Size = DesignedControl.Size

    moDesignerHost = moDesignSurface.GetService(GetType(IDesignerHost))
    moSelection = moDesignSurface.GetService(GetType(ISelectionService))

    ' The surface's root component is used as a Form; it is made borderless and docked to fill the
    ' view so it looks like the designed control.
    moRootForm = moDesignerHost.RootComponent
    moRootForm.FormBorderStyle = FormBorderStyle.None
    moRootForm.Size = DesignedControl.Size
    moRootForm.Location = DesignedControl.Location
    moRootForm.Dock = DockStyle.Fill

    ' Clearing the container's collection happens inside CloneControlsRecursive, which moves the
    ' children onto the root form and disposes the originals.
    DesignedControl.Enabled = True

    If moRootForm IsNot Nothing Then
      CloneControlProperties(DesignedControl, moRootForm)
      CloneControlsRecursive(DesignedControl.Controls, moRootForm)
    End If

    Dim oContainerCtrl As Control = DesignedControl.Parent
    ' The view is added to the designed control's parent, not to this designer, so it overlays the
    ' original where it sits.
    oContainerCtrl.Controls.Add(moDesignerView)
    moDesignerView.BringToFront()
    Me.ClearSelect()

    ' These handlers are attached only after the cloning, so filling the root form does not mark
    ' the document dirty.
    AddHandler moRootForm.ControlAdded, AddressOf moRootForm_ControlAdded
    AddHandler moRootForm.ControlRemoved, AddressOf moRootForm_ControlRemoved

    ' Enabling the undo engine last keeps the initial population out of the undo history, because
    ' the engine records changes only while enabled.
    moDesignSurface.UndoEngine.Enabled = True

  End Sub

  Private Sub StopDesign()
    If moRootForm Is Nothing Then
      Exit Sub
    End If

    ' Detaching first and turning undo off keeps the copy-back into DesignedControl from raising
    ' Dirty or adding undo entries.
    RemoveHandler moRootForm.ControlAdded, AddressOf moRootForm_ControlAdded
    RemoveHandler moRootForm.ControlRemoved, AddressOf moRootForm_ControlRemoved

    moDesignSurface.UndoEngine.Enabled = False

    CloneControlProperties(moRootForm, DesignedControl)
    ' Runs in the opposite direction to StartDesign: the surface controls are recreated under
    ' DesignedControl through the designer host, and the surface controls themselves are disposed.
    CloneControlsRecursive(moRootForm.Controls, DesignedControl)

    If DesignedControl IsNot Nothing Then
      Dim oContainerCtrl As Control = DesignedControl.Parent
      oContainerCtrl.Controls.Remove(moDesignerView)
    End If

    moSelection = Nothing
    moDesignerHost = Nothing
    moDesignSurface = Nothing
    DesignedControl = Nothing

  End Sub

  ''' <summary>
  ''' Empties the root form and forgets all descriptors, so controls cloned later get fresh grid
  ''' entries; SelectionChanged lets subscribers refresh.
  ''' </summary>
  Public Sub Clean()
    If moRootForm Is Nothing = False Then
      moRootForm.Controls.Clear()
    End If

    moCustomTypeDescriptors = New Dictionary(Of Control, clCustomFormTypeDescriptor)

    RaiseEvent SelectionChanged()

  End Sub

  ''' <summary>
  ''' For each allowed name, reads the value through the original's property descriptor and writes
  ''' it through the clone's, then registers the clone's descriptors for the property grid. Failures
  ''' on a single property are logged and skipped, so one bad property never stops the rest.
  ''' </summary>
  Private Sub CloneControlProperties(original As Control, clone As Control)

    ' Properties kopieren
    Dim oOriginalProperties As System.ComponentModel.PropertyDescriptorCollection = TypeDescriptor.GetProperties(original)
    Dim oCloneProperties As System.ComponentModel.PropertyDescriptorCollection = TypeDescriptor.GetProperties(clone)
    Dim oMyProperties As New System.ComponentModel.PropertyDescriptorCollection(Nothing)

    For Each sProp As String In AllowedCtrlProperties
      If sProp = "ToolTipText" Then
        ' ToolTipText is copied only for originals that implement IHasToolTipText.
        If TypeOf original Is IHasToolTipText = False Then
          Continue For
        End If
      End If

      If sProp = "Location" Then
        ' Location is skipped for forms, so the root form keeps the position StartDesign gave it.
        If GetType(Form).IsAssignableFrom(original.GetType) Then
          Continue For
        End If
      End If

      Dim pd2 As PropertyDescriptor = oCloneProperties(sProp)
      ' The grid entry is the clone's descriptor for the listed name, added before the ChartLayout
      ' remap, so the grid shows ChartLayout while the value itself travels through
      ' ChartLayoutBlob.
      oMyProperties.Add(pd2)

      If sProp = "ChartLayout" Then
        sProp = "ChartLayoutBlob"
        pd2 = oCloneProperties(sProp)
      End If

      Dim pd1 As PropertyDescriptor = oOriginalProperties(sProp)

      If pd1 IsNot Nothing AndAlso pd2 IsNot Nothing Then
        Try
          Dim sCurrentValue = pd1.GetValue(original)
          If sProp = "BackColor" Then
            Dim oColor As Color = sCurrentValue
            ' Only an alpha of exactly 254 is skipped; any other BackColor, including fully
            ' transparent ones, is copied.
            If oColor.A = 254 Then
              ' Disabled control switches to an odd BackColor here with transparency 0xFE, copying that is a bad idea as it can not be restored if not present in palette (AKA colour diving)
              Continue For
            End If
          End If
          pd2.SetValue(clone, sCurrentValue)
        Catch ex As Exception
          mdLogger.SilentlyIgnoreException(ex)
        End Try

      End If

    Next

    '' Properties-Descriptor übernehmen
    If moCustomTypeDescriptors.ContainsKey(clone) = False Then
      ' The first call for a clone fixes its grid properties; a later call with the same clone
      ' keeps the earlier collection.
      moCustomTypeDescriptors.Add(clone, New clCustomFormTypeDescriptor(clone, oMyProperties))
    End If

  End Sub

  ''' <summary>
  ''' Moves a control collection into cloneContainer: each child is recreated through the designer
  ''' host, has its allowed properties copied, is added, and is recursed into as needed; afterwards
  ''' the originals are disposed and the source collection is emptied.
  ''' </summary>
  Private Sub CloneControlsRecursive(originalControls As Control.ControlCollection, cloneContainer As Control)

    Dim oNewCtrl As Control

    For Each originalCtrl As Control In originalControls
      If TypeOf originalCtrl.Parent Is ICustomFormControl AndAlso TypeOf originalCtrl.Parent Is ICustomFormControlContainer = False Then
        ' Children of an ICustomFormControl that is not also a container are left alone entirely;
        ' the method returns before cloning and also before the dispose and clear steps.
        Return
      End If
      ' Controls tagged this way are neither cloned nor kept out of disposal; they are disposed
      ' with the rest of the collection below.
      If TypeOf originalCtrl.Tag Is String AndAlso DirectCast(originalCtrl.Tag, String) = "EXCLUDE_FROM_CUSTOM_FORMDESIGNER" Then
        Continue For
      End If

      oNewCtrl = moDesignerHost.CreateComponent(originalCtrl.GetType())
      If oNewCtrl Is Nothing Then
        Continue For
      End If

      If TypeOf oNewCtrl Is TextBox Then
        ' AutoSize is set before the other properties, so later Size values apply with the
        ' original AutoSize mode already in place.
        DirectCast(oNewCtrl, System.Windows.Forms.TextBox).AutoSize = DirectCast(originalCtrl, System.Windows.Forms.TextBox).AutoSize
      End If

      CloneControlProperties(originalCtrl, oNewCtrl)

      cloneContainer.Controls.Add(oNewCtrl)

      ' wir brauchen die Childcontrols nicht clonen, sofern sie im Original leer sind und der cloneContainer dieselbe Anzahl von Controls hat
      If oNewCtrl.Controls.Count <> originalCtrl.Controls.Count AndAlso TypeOf originalCtrl Is ucMultiRowControl = False Then
        CloneControlsRecursive(originalCtrl.Controls, oNewCtrl)
      End If

    Next

    ' The disposal loop runs over the source collection after cloning, which makes this a move
    ' rather than a copy; callers must not use the original children afterwards.
    For Each ctrl As Control In originalControls
      ctrl.Dispose()
    Next

    originalControls.Clear()

  End Sub

  ''' <summary>
  ''' Builds everything tied to the new primary selection: the grid descriptor, the designer verb
  ''' links, the move and resize hooks and the field list highlight.
  ''' </summary>
  Private Sub moSelection_SelectionChanged(sender As Object, e As EventArgs) Handles moSelection.SelectionChanged

    Dim oDescriptor As clCustomFormTypeDescriptor = Nothing
    Dim oControl As Control = Nothing

    If Me.moSelection.PrimarySelection IsNot Nothing AndAlso TypeOf Me.moSelection.PrimarySelection Is Control Then

      ' Plain ucCustomForm instances are excluded unless they are also ucCustomFormControl; every
      ' other control type passes.
      If TypeOf Me.moSelection.PrimarySelection Is ucCustomFormControl OrElse TypeOf Me.moSelection.PrimarySelection Is ucCustomForm = False Then

        oControl = Me.moSelection.PrimarySelection

        If moCustomTypeDescriptors.ContainsKey(oControl) Then

          oDescriptor = moCustomTypeDescriptors(oControl)

          If TypeOf oControl Is ICustomFormControlDesignerProvider Then
            ' The designer is created only to read its verbs and is disposed right after;
            ' ControlDesignerVerb_Clicked creates a new one and matches the verb by its text.
            Dim oDesigner As IDesigner = DirectCast(oControl, ICustomFormControlDesignerProvider).GetDesigner(Me.moDesignSurface)
            If oDesigner IsNot Nothing Then

              ' ControlDesignerVerbs listen füllen
              Me.DesignerVerbs.Controls.Clear()

              For Each oVerb As DesignerVerb In oDesigner.Verbs
                ' Only supported, visible verbs get a link; clicks on the links are all routed to
                ' ControlDesignerVerb_Clicked.
                If oVerb.Supported AndAlso oVerb.Visible Then
                  Dim oDesignerVerb As New LinkLabel
                  oDesignerVerb.Text = oVerb.Text
                  oDesignerVerb.AutoSize = True
                  AddHandler oDesignerVerb.Click, AddressOf ControlDesignerVerb_Clicked
                  Me.DesignerVerbs.Controls.Add(oDesignerVerb)
                End If
              Next

              oDesigner.Dispose()

            End If
          Else
            Me.DesignerVerbs.Controls.Clear()
          End If

        End If
      End If
    End If

    ' A selection without a registered descriptor, or with no selection at all, sets the grid to
    ' Nothing and empties it.
    Me.PropertyGrid.SelectedObject = oDescriptor

    If SelectedControl IsNot Nothing Then
      ' The old control's hooks are removed before the field is replaced, so only the current
      ' selection raises Dirty on move or resize.
      RemoveHandler SelectedControl.LocationChanged, AddressOf SelectedControl_LocationChanged
      RemoveHandler SelectedControl.SizeChanged, AddressOf SelectedControl_SizeChanged
    End If
    SelectedControl = oControl
    If SelectedControl IsNot Nothing Then
      AddHandler SelectedControl.LocationChanged, AddressOf SelectedControl_LocationChanged
      AddHandler SelectedControl.SizeChanged, AddressOf SelectedControl_SizeChanged
    End If

    TrySelectField()

    RaiseEvent SelectionChanged()
  End Sub

  Private Sub PropertyGrid_PropertyValueChanged(s As Object, e As EventArgs) Handles PropertyGrid.PropertyValueChanged
    Dirty()
  End Sub

  Private Sub SelectedControl_LocationChanged(sender As Object, e As EventArgs)
    Dirty()
  End Sub

  Private Sub SelectedControl_SizeChanged(sender As Object, e As EventArgs)
    Dirty()
  End Sub

  Private Sub moRootForm_ControlAdded(sender As Object, e As EventArgs)
    Dirty()
  End Sub

  Private Sub moRootForm_ControlRemoved(sender As Object, e As EventArgs)
    Dirty()
  End Sub

  Private Sub TrySelectField()
    ' Needs a selected control whose Tag, turned into text, is not empty.
    If Me.SelectedControl Is Nothing OrElse IsNotEmpty(MakeText(Me.SelectedControl.Tag)) = False Then
      Return
    End If

    Dim oTagHandler As New clTagHandler(MakeText(Me.SelectedControl.Tag))
    ' The tag keys are tried in this order; the first one whose first value is a five-character
    ' key in FieldMap and which the list accepts as its selection wins.
    Dim sFillTypes() As String = {"get", "set", "desc", "header", "group"}

    For Each sFillType In sFillTypes
      Dim aTagValues() As String = oTagHandler.ItemValues(sFillType)
      If aTagValues.Length > 0 AndAlso aTagValues(0).Length = 5 AndAlso mdGlobals.FieldMap.ContainsKey(aTagValues(0)) Then
        Dim oFieldEntry As mdFieldmap.FieldMap.Entry
        oFieldEntry = mdGlobals.FieldMap.Item(aTagValues(0))
        Me.FieldsList.SelectedItem = oFieldEntry

        ' The identity check confirms the list accepted the entry before scrolling to its row;
        ' otherwise the next tag key is tried.
        If Me.FieldsList.SelectedItem Is oFieldEntry Then
          Me.FieldsList.EnsureVisible(Me.FieldsList.Rows.IndexOf(Me.FieldsList.SelectedRow), 1)
          Exit For
        End If
      End If
    Next

  End Sub

  ''' <summary>
  ''' Any failure while finding or running the verb is logged and otherwise ignored.
  ''' </summary>
  Private Sub ControlDesignerVerb_Clicked(sender As Object, e As EventArgs)
    Try
      Dim oDesignerVerb As LinkLabel = sender
      Dim oControl As Control = Me.moSelection.PrimarySelection
      If TypeOf oControl Is ICustomFormControlDesignerProvider Then
        Dim oDesigner As IDesigner = DirectCast(oControl, ICustomFormControlDesignerProvider).GetDesigner(Me.moDesignSurface)
        Dim oVerben As DesignerVerbCollection = oDesigner.Verbs
        For Each oVerb As DesignerVerb In oVerben
          If oVerb.Text = oDesignerVerb.Text Then
            oVerb.Invoke()
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      mdLogger.SilentlyIgnoreException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns Nothing outside design mode. Otherwise it clones Original onto the root form and then
  ''' moves it relative to the current selection; with bDoAutoArrange it also positions it and grows
  ''' the parent to fit.
  ''' </summary>
  Public Function AddItem(Original As Control, bDoAutoArrange As Boolean) As Control

    If Me.DesignMode = False Then Return Nothing

    Dim oCurrentForm As Form = moDesignerHost.RootComponent
    Dim oClone As Control = moDesignerHost.CreateComponent(Original.GetType())
    If oClone IsNot Nothing Then
      CloneControlProperties(Original, oClone)

      ' A ucCustomFormTabPage clone is not added to the root form here; it gets a parent only
      ' through the TabControl branch below.
      If TypeOf oClone Is ucCustomFormTabPage = False Then
        oCurrentForm.Controls.Add(oClone)
      End If

      ' wir brauchen die Childcontrols nicht clonen, sofern sie im Original leer sind und der cloneContainer dieselbe Anzahl von Controls hat
      If oClone.Controls.Count <> Original.Controls.Count Then
        CloneControlsRecursive(Original.Controls, oClone)
      End If

    End If

    ' A group box dropped on a group box becomes its sibling, placed below it with the same width.
    ' Example: selected at (10,20), height 100, bottom margin 3 and clone top margin 3 gives
    ' (10,126).
    If TypeOf Me.SelectedControl Is GroupBox AndAlso TypeOf oClone Is GroupBox Then
      oClone.Parent = Me.SelectedControl.Parent
      If bDoAutoArrange Then
        oClone.Location = New Point(Me.SelectedControl.Location.X, Me.SelectedControl.Location.Y + Me.SelectedControl.Size.Height + Me.SelectedControl.Margin.Bottom + oClone.Margin.Top)
        oClone.Width = Me.SelectedControl.Size.Width
      End If

    ElseIf TypeOf Me.SelectedControl Is GroupBox OrElse TypeOf Me.SelectedControl Is TabPage Then
      ' Into a selected GroupBox or TabPage the clone goes inside, at the top-left of its display
      ' rectangle plus the clone's margins.
      oClone.Parent = Me.SelectedControl
      If bDoAutoArrange Then
        oClone.Location = New Point(Me.SelectedControl.DisplayRectangle.Left + oClone.Margin.Left, Me.SelectedControl.DisplayRectangle.Y + oClone.Margin.Top)
      End If

    ElseIf TypeOf Me.SelectedControl Is TabControl Then
      ' A TabControl accepts only TabPage clones; any other clone is removed, disposed and
      ' reported, and the method returns Nothing.
      If TypeOf oClone Is TabPage Then
        oClone.Parent = Me.SelectedControl
      Else
        oClone.Parent.Controls.Remove(oClone)
        oClone.Dispose()
        ShowError(_T("Ein Feld aus der Box kann nicht auf einem TabControl abgelegt werden", Nothing))
        Return Nothing
      End If

    ElseIf Me.SelectedControl IsNot Nothing Then
      oClone.Parent = Me.SelectedControl.Parent
      If bDoAutoArrange Then
        ' After a label, a clone that is not a label goes to its right on the same line; every
        ' other pairing goes below the selection.
        If (TypeOf Me.SelectedControl Is Label OrElse TypeOf Me.SelectedControl Is ucCustomFormLabel) AndAlso
            (TypeOf oClone Is Label = False AndAlso TypeOf oClone Is ucCustomFormLabel = False) Then
          oClone.Location = New Point(Me.SelectedControl.Location.X + Me.SelectedControl.Size.Width + Me.SelectedControl.Margin.Right + oClone.Margin.Left, Me.SelectedControl.Location.Y)
        Else
          oClone.Location = New Point(Me.SelectedControl.Location.X, Me.SelectedControl.Location.Y + Me.SelectedControl.Size.Height + Me.SelectedControl.Margin.Bottom + oClone.Margin.Top)
        End If
      End If

    Else
      ' With no selection a TabPage clone is disposed and rejected; other clones stay on the root
      ' form at its padded top-left corner.
      If TypeOf oClone Is TabPage Then
        oClone.Dispose()
        ShowError(_T("Ein Feld aus der Box kann nicht auf dem ersten TabPage abgelegt werden", Nothing))
        Return Nothing
      End If
      If bDoAutoArrange Then
        oClone.Location = New Point(oClone.Margin.Left + oClone.Parent.Padding.Left, oClone.Margin.Top + oClone.Parent.Padding.Top)
      End If
    End If

    If bDoAutoArrange Then
      ' The parent only grows, by the clone's far margin plus the parent's padding, and never
      ' shrinks.
      If oClone.Right > oClone.Parent.Width Then
        oClone.Parent.Width = oClone.Right + oClone.Margin.Right + oClone.Parent.Padding.Right
      End If
      If oClone.Bottom > oClone.Parent.Height Then
        oClone.Parent.Height = oClone.Bottom + oClone.Margin.Bottom + oClone.Parent.Padding.Bottom
      End If
    End If
    ' The parent's child count is appended to the name, for example "txt" in a parent with 5
    ' children becomes "txt5".
    oClone.Name &= oClone.Parent.Controls.Count.ToString

    ' Selecting the clone runs the selection-changed handling, so the grid and verbs switch to it.
    Me.moSelection.SetSelectedComponents(New Control() {oClone})
    Return oClone

  End Function

  Public Sub SelectAll()
    ' Selects only the root form's direct children, not controls nested inside containers.
    moSelection.SetSelectedComponents(moRootForm.Controls, SelectionTypes.Replace)
  End Sub

  Public Sub Copy()
    moCopyBuffer.Clear()
    Dim oControl As Control
    For Each oControl In moSelection.GetSelectedComponents
      moCopyBuffer.Add(oControl)
    Next
  End Sub

  Public Sub Paste()
    Dim oNeuSelection As New List(Of Control)
    Dim oOriginal As Control
    For Each oOriginal In moCopyBuffer
      ' Auto arrange is off, so each clone keeps the copied Location; the placement by selection
      ' still applies. Entries can be Nothing when AddItem rejects a clone.
      oNeuSelection.Add(AddItem(oOriginal, False))
    Next
    moSelection.SetSelectedComponents(oNeuSelection)
  End Sub

  Public Sub Delete()
    Dim oControl As Control
    For Each oControl In moSelection.GetSelectedComponents
      ' Controls are only detached from their parents, not disposed.
      oControl.Parent.Controls.Remove(oControl)
    Next
    ClearSelect()
    Dirty()
  End Sub

  Public Sub Undo()
    moDesignSurface.UndoEngine.Undo()
  End Sub

  Public Function EnableUndo() As Boolean
    Return moDesignSurface.UndoEngine.EnableUndo
  End Function

  Public Sub Redo()
    moDesignSurface.UndoEngine.Redo()
  End Sub

  Public Function EnableRedo() As Boolean
    Return moDesignSurface.UndoEngine.EnableRedo
  End Function

  Public Enum AlignType
    AlignLeft
    AlignRight
    AlignCenter
    AlignTop
    AlignBottom
    AlignMiddle
  End Enum

  Public Enum SameSizeType
    SameHeight
    SameWidth
  End Enum

  ''' <summary>
  ''' The primary selection is the reference, and every selected control, the reference included, is
  ''' moved onto its edge or centre line. Example for AlignCenter: reference Left 100 and Width 80
  ''' with an item of Width 40 gives 100 + 40 - 20 = 120.
  ''' </summary>
  Public Sub Align(lHow As AlignType)

    Dim oMaster As Control = Me.moSelection.PrimarySelection

    ' Fewer than two selected controls leave everything unchanged.
    If Me.SelectionCount < 2 Then
      Exit Sub
    End If

    Dim oItem As Control

    For Each oItem In moSelection.GetSelectedComponents
      Select Case lHow
        Case AlignType.AlignLeft
          oItem.Left = oMaster.Left
        Case AlignType.AlignCenter
          ' CInt rounds halves to even, so an odd width of 81 counts as 40 here.
          oItem.Left = oMaster.Left + CInt(oMaster.Width / 2) - CInt(oItem.Width / 2)
        Case AlignType.AlignRight
          oItem.Left = oMaster.Left + oMaster.Width - oItem.Width
        Case AlignType.AlignTop
          oItem.Top = oMaster.Top
        Case AlignType.AlignMiddle
          oItem.Top = oMaster.Top + CInt(oMaster.Height / 2) - CInt(oItem.Height / 2)
        Case AlignType.AlignBottom
          oItem.Top = oMaster.Top + oMaster.Height - oItem.Height
      End Select
    Next

    ' Reselecting refreshes the selection so the moved controls show their new bounds.
    ReSelect()
    Dirty()
  End Sub

  ''' <summary>
  ''' Copies the primary selection's height or width to every selected control; needs at least two
  ''' selected.
  ''' </summary>
  Public Sub SameSize(lHow As SameSizeType)

    Dim oMaster As Control = Me.moSelection.PrimarySelection

    If Me.SelectionCount < 2 Then
      Exit Sub
    End If

    Dim oItem As Control

    For Each oItem In Me.moSelection.GetSelectedComponents
      Select Case lHow
        Case SameSizeType.SameHeight
          oItem.Height = oMaster.Height
        Case SameSizeType.SameWidth
          oItem.Width = oMaster.Width
      End Select
    Next

    ReSelect()
    Dirty()
  End Sub

  ''' <summary>
  ''' Returns the list value closest to iTarget; on a tie the earlier value stays, and an empty list
  ''' gives Integer.MaxValue.
  ''' </summary>
  Private Function NearestNeighbour(oList As List(Of Integer), iTarget As Integer) As Integer
    Dim iResult As Integer = Integer.MaxValue
    For Each i In oList
      If (Math.Abs(i - iTarget) < Math.Abs(iResult - iTarget)) Then
        iResult = i
      End If
    Next
    Return iResult
  End Function

  ''' <summary>
  ''' Snaps the selected controls to a grid in two passes. The first snaps each top to a known row,
  ''' each left to a known column and each width to a known width for that column, all within the
  ''' magnetic range. The second restacks the rows 24 pixels apart and evens out the right edges of
  ''' the last control in each row.
  ''' </summary>
  Public Sub Beautify()
    Try
      Dim oColumns As New SortedList(Of Integer, SortedList(Of Integer, Control))
      Dim oColumnHeaders As New Dictionary(Of Integer, List(Of Integer))
      Dim lHeightAdds As New List(Of Integer)
      Dim lRightBounds As New List(Of Integer)

      Dim oStartPoint As Control = Me.moSelection.PrimarySelection
      ' When a group box is primary, its children are selected instead, and the first of them
      ' becomes the start point, so oStartPoint.Parent is the group box from then on.
      Dim bIsGroupBoxItem As Boolean = TypeOf oStartPoint Is GroupBox

      Dim lMagneticRange As Integer = 10

      If oStartPoint Is Nothing Then
        oStartPoint = Me.moRootForm
        ' With nothing selected the whole root form is laid out and snapping is looser, 20 pixels
        ' instead of 10.
        lMagneticRange = 20
      End If
      If bIsGroupBoxItem OrElse TypeOf oStartPoint Is frmManagedForm Then
        Me.moSelection.SetSelectedComponents(oStartPoint.Controls)
        oStartPoint = Me.moSelection.PrimarySelection
      End If

      ' 'Magic' numbers for column headers
      If bIsGroupBoxItem = False Then
        ' Row 3 is seeded only outside group boxes; an empty row 3 is dropped again after the
        ' first pass.
        oColumns.Add(3, New SortedList(Of Integer, Control))
      End If
      oColumnHeaders.Add(3, New List(Of Integer))
      ' Each column key maps to the widths allowed in that column; new lefts and widths found
      ' during the pass are added, so later controls snap to earlier ones.
      oColumnHeaders(3).Add(54)
      oColumnHeaders(3).Add(91)
      oColumnHeaders(3).Add(125)
      oColumnHeaders.Add(100, New List(Of Integer))
      oColumnHeaders(100).Add(98)
      oColumnHeaders(100).Add(170)
      oColumnHeaders(100).Add(205)
      oColumnHeaders.Add(135, New List(Of Integer))
      oColumnHeaders(135).Add(135)
      oColumnHeaders(135).Add(170)
      oColumnHeaders.Add(290, New List(Of Integer))
      oColumnHeaders(290).Add(91)
      oColumnHeaders.Add(387, New List(Of Integer))
      oColumnHeaders(387).Add(170)

      lHeightAdds.Add(208)
      lHeightAdds.Add(280)
      lHeightAdds.Add(315)
      lHeightAdds.Add(350)
      lHeightAdds.Add(566)

      For Each oItem As Control In Me.moSelection.GetSelectedComponents
        ' Margins are taken off so snapping works on the outer edge. Example: Top 57 with top
        ' margin 3 gives 54; row 3 is 51 away, more than 10, so 54 becomes a new row.
        Dim lTop As Integer = oItem.Top - oItem.Margin.Top
        For Each cWhere As Integer In oColumns.Keys
          If Math.Abs(cWhere - lTop) < lMagneticRange Then
            lTop = cWhere
            Exit For
          End If
        Next
        If Not oColumns.ContainsKey(lTop) Then
          oColumns.Add(lTop, New SortedList(Of Integer, Control))
        End If
        Dim lLeft As Integer = oItem.Left - oItem.Margin.Left
        ' Near the left edge of a group box, the left is pinned to the group box's display
        ' rectangle before column snapping.
        If lLeft < 30 AndAlso TypeOf oStartPoint.Parent Is GroupBox Then
          lLeft = oStartPoint.Parent.DisplayRectangle.X
        End If
        For Each cWhere As Integer In oColumnHeaders.Keys
          ' Example: Left 104 with left margin 3 gives 101, which is 1 from column 100 and snaps
          ' to it; a width of 172 in that column then snaps to 170.
          If Math.Abs(cWhere - lLeft) < lMagneticRange Then
            lLeft = cWhere
            Exit For
          End If
        Next
        If Not oColumnHeaders.ContainsKey(lLeft) Then
          oColumnHeaders.Add(lLeft, New List(Of Integer))
        End If

        Dim lWidth As Integer = oItem.Width
        For Each cWidth As Integer In oColumnHeaders(lLeft)
          If Math.Abs(cWidth - lWidth) < lMagneticRange Then
            lWidth = cWidth
            Exit For
          End If
        Next
        If Not oColumnHeaders(lLeft).Contains(lWidth) Then
          oColumnHeaders(lLeft).Add(lWidth)
        End If
        oItem.Location = New Point(lLeft + oItem.Margin.Left, lTop + oItem.Margin.Top)
        ' CheckBoxes always get height 22; other controls get at least 22.
        oItem.Size = New Size(lWidth, If(TypeOf oItem Is CheckBox, 22, Max(oItem.Height, 22)))

        ' Within a row, controls are keyed by their snapped left; two controls landing on the same
        ' row and left make Add throw, which ends the pass through the catch below.
        oColumns(lTop).Add(lLeft, oItem)
      Next
      If oColumns.ContainsKey(3) AndAlso oColumns(3).Count = 0 Then
        oColumns.Remove(3)
      End If

      If oColumns.Count = 0 Then
        Exit Try
      End If

      ' Rows are restacked starting at the first row's key, or at the group box's display top when
      ' that key is below 30.
      Dim i As Integer = oColumns.Keys(0)
      If i < 30 AndAlso TypeOf oStartPoint.Parent Is GroupBox Then
        i = oStartPoint.Parent.DisplayRectangle.Y
      End If

      Dim lPreviousIndex As Integer = oColumns.Keys(0)

      Dim oLastControl As Control = Nothing
      For Each oRowKVPair As KeyValuePair(Of Integer, SortedList(Of Integer, Control)) In oColumns
        ' A gap above 30 pixels between original row keys adds one empty 24-pixel row, so
        ' separated blocks stay separated.
        If (oRowKVPair.Key - lPreviousIndex) > 30 Then
          i += 24
        End If
        lPreviousIndex = oRowKVPair.Key
        For Each oColumnKVPair As KeyValuePair(Of Integer, Control) In oRowKVPair.Value
          oLastControl = oColumnKVPair.Value
          If TypeOf (oColumnKVPair.Value) IsNot GroupBox Then
            ' Group boxes keep their vertical position; everything else moves to the running row
            ' offset plus its top margin.
            oColumnKVPair.Value.Location = New Point(oColumnKVPair.Value.Left, i + oColumnKVPair.Value.Margin.Top)
          End If

        Next
        i += 24
        '' again, some numbers
        Dim lRightBound As Integer = oLastControl.Right
        For Each cRightBound As Integer In lRightBounds
          ' The right edge of the row's rightmost control snaps to any earlier row's edge within 5
          ' pixels, and that control is widened or narrowed to match.
          If Math.Abs(cRightBound - lRightBound) < 5 Then
            lRightBound = cRightBound
            Exit For
          End If
        Next
        If Not lRightBounds.Contains(lRightBound) Then
          lRightBounds.Add(lRightBound)
        End If
        oLastControl.Width = lRightBound - oLastControl.Left
      Next
      If bIsGroupBoxItem Then
        ' special code for Groupbox
        Dim lNewHeight As Integer = oLastControl.Bottom + oLastControl.Margin.Bottom + oStartPoint.Parent.Padding.Bottom
        For Each oSibling As Control In oStartPoint.Parent.Parent.Controls
          If TypeOf oSibling Is GroupBox AndAlso oSibling IsNot oStartPoint.Parent AndAlso oSibling.Bottom = oStartPoint.Parent.Bottom Then
            lNewHeight = oStartPoint.Parent.Height
          End If
        Next
        ' The width snaps to the nearest value in the preset list.
        oStartPoint.Parent.Size = New Size(NearestNeighbour(lHeightAdds, oStartPoint.Parent.Width), lNewHeight)
      End If

    Catch ex As Exception
      ' Any failure ends the layout where it is; the reselect and Dirty below still run.
      mdLogger.SilentlyIgnoreException(ex)
    End Try

    ReSelect()
    Dirty()
  End Sub

  ''' <summary>
  ''' Both read from the selection service, so they need an active design session.
  ''' </summary>
  Public Function SelectionCount() As Integer
    Return moSelection.SelectionCount
  End Function

  Public Function PrimarySelection()
    Return moSelection.PrimarySelection
  End Function

  Public ReadOnly Property ControlsInternal() As Control.ControlCollection
    Get
      ' Returns the designed control's own children, which are empty during a design session
      ' because they have been moved onto the surface.
      Return Me.DesignedControl.Controls
    End Get
  End Property

  Public Sub Dirty()
    Me.RaiseChanged(Me, "91")
  End Sub

  Public Sub ReSelect()
    '
    ' Aktuelle Selektion neu setzen, damit z.B. bei GroupBox der Parent der GroupBox für Besse-Button verfügbar wird!
    '
    Dim oSelection As New List(Of Control)
    For Each oControl As Control In Me.moSelection.GetSelectedComponents
      oSelection.Add(oControl)
    Next
    ' Setting an empty selection first forces the service to report a change even when the
    ' selection is the same.
    Me.moSelection.SetSelectedComponents(New Control() {})
    Me.moSelection.SetSelectedComponents(oSelection)
  End Sub

  Public Sub ClearSelect()
    Me.moSelection.SetSelectedComponents(New Control() {})
  End Sub

  Private Sub moRootForm_KeyDown(sender As Object, e As KeyEventArgs) Handles moRootForm.KeyDown
    Me.RaiseKeyDown(sender, e)
  End Sub

  Private Sub clCustomFormDesigner_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    Me.RaiseKeyDown(sender, e)
  End Sub

  ''' <summary>
  ''' W, A, S and D nudge every selected control by one pixel, after the key has been passed on
  ''' through RaiseKeyDown. Handled keys and Ctrl combinations are ignored.
  ''' </summary>
  Private Sub moDesignerView_KeyDown(sender As Object, e As KeyEventArgs) Handles moDesignerView.KeyDown
    Me.RaiseKeyDown(sender, e)
    If e.Handled OrElse e.Control Then
      Return
    End If
    If IsOneOf(e.KeyCode, Keys.W, Keys.A, Keys.S, Keys.D) = False Then
      Return
    End If

    If Me.moSelection.PrimarySelection Is Nothing OrElse TypeOf Me.moSelection.PrimarySelection Is Control = False Then
      Return
    End If
    ' The same form test as the selection handler: plain ucCustomForm primaries are not nudged.
    If TypeOf Me.moSelection.PrimarySelection Is ucCustomFormControl = False AndAlso TypeOf Me.moSelection.PrimarySelection Is ucCustomForm Then
      Return
    End If

    Dim cNew As New List(Of Control)
    For Each c As Control In Me.moSelection.GetSelectedComponents
      Select Case e.KeyCode
        Case Keys.W
          c.Top -= 1
        Case Keys.A
          c.Left -= 1
        Case Keys.S
          c.Top += 1
        Case Keys.D
          c.Left += 1
      End Select
      cNew.Add(c)
    Next

    ' Reselecting refreshes the selection so the moved controls show their new bounds.
    Me.moSelection.SetSelectedComponents(Nothing)
    Me.moSelection.SetSelectedComponents(cNew)

  End Sub

  Private Sub moSelection_SelectionChanging(sender As Object, e As EventArgs) Handles moSelection.SelectionChanging
    ' Keeps the root form out of the selection, so it never becomes the primary control that is
    ' edited or moved.
    If Me.moSelection.PrimarySelection Is Me.moRootForm Then
      Me.moSelection.SetSelectedComponents(New Control() {Me.moRootForm}, SelectionTypes.Remove)
    End If
  End Sub

  Private Sub moDesignSurface_UndoStackChanged() Handles moDesignSurface.UndoStackChanged
    ' Subscribers to SelectionChanged are also told when the undo stack changes.
    RaiseEvent SelectionChanged()
  End Sub

  Private Sub clCustomFormDesigner_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
    ' Keeps the overlay the same size as the designed control.
    Me.moDesignerView.Size = Me.DesignedControl.Size
  End Sub

  ''' <summary>
  ''' Presents a control to the property grid with only the property descriptors collected by
  ''' CloneControlProperties. GetPropertyOwner returns the host control, so grid edits go straight
  ''' to the clone on the surface; the other members return empty collections or Nothing, which
  ''' shows no events, attributes or custom editors.
  ''' </summary>
  Public Class clCustomFormTypeDescriptor
    Implements ICustomTypeDescriptor

    Private moHostControl As Control
    Private moProps As PropertyDescriptorCollection

    Public Sub New(ByVal hostControl As Control, ByVal props As PropertyDescriptorCollection)
      MyBase.New()
      moHostControl = hostControl
      moProps = props
    End Sub

    Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
      Return New System.ComponentModel.AttributeCollection(Nothing)
    End Function

    Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
      ' The class name shown is the ICustomFormControl interface name, the same for every control.
      Return GetType(ICustomFormControl).Name
    End Function

    Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
      Return Nothing
    End Function

    Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
      Return Nothing
    End Function

    Public Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
      Return Nothing
    End Function

    Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
      Return Nothing
    End Function

    Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
      Return Nothing
    End Function

    Public Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
      Return New System.ComponentModel.EventDescriptorCollection(Nothing)
    End Function

    Public Function GetEvents(attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
      Return New System.ComponentModel.EventDescriptorCollection(Nothing)
    End Function

    Public Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
      Return moProps
    End Function

    Public Function GetProperties(attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
      Return moProps
    End Function

    Public Function GetPropertyOwner(pd As System.ComponentModel.PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
      Return moHostControl
    End Function

  End Class

End Class
