' Provides a DataGridView cell that stores a lookup key as a string and shows and edits it through
' a search-box control. GetFormattedValue turns the key into display text with the control's Query
' and caches the last key and text, and ParseFormattedValue turns edited text back into a key with
' QueryKeyFromValue. When editing starts, InitializeEditingControl takes the grid's editing
' control, fills its list from DataBlock using FilterTag, and loads the current key under a lock
' so that loading does not count as a change. A selection made by the user marks the grid cell
' dirty. The grid then reads display text from GetEditingControlFormattedValue and passes it back
' through ParseFormattedValue. Painting draws the cell's own background, border, search chrome and
' text, using the current theme when one is set.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class DataGridViewSearchBoxCell
  Inherits DataGridViewCell

  Public Property TemplateSearchBoxColumn As DataGridViewSearchBoxColumn
  ''' <summary>
  ''' Source for the search box's list. It is dereferenced without a check whenever a control is
  ''' filled, so it must be set before editing or formatting.
  ''' </summary>
  Public Property DataBlock As clDataBlock
  Public Property FilterTag As String
  Public Property UnselectAllowed As Boolean = False

  ''' <summary>
  ''' Holds the control most recently returned by GetOrCreateEditingControl. ParseFormattedValue
  ''' uses it directly, so an earlier InitializeEditingControl or GetFormattedValue call must have
  ''' set it.
  ''' </summary>
  Private moSearchBoxControl As DataGridViewSearchBoxControl = Nothing

  ''' <summary>
  ''' Single-entry lookup cache: the last key text that was looked up, and the display text it
  ''' produced.
  ''' </summary>
  Private mstrLastFetchedFormatedOrigValue As String
  Private mstrFormatedValue As String

  ''' <summary>
  ''' The grid clones template cells for new rows, so the lookup settings are copied onto the clone
  ''' here. Each new row's cell then fills its list the same way.
  ''' </summary>
  Public Overrides Function Clone() As Object
    Dim clonedCell = CType(MyBase.Clone(), DataGridViewSearchBoxCell)
    clonedCell.DataBlock = DataBlock
    clonedCell.FilterTag = FilterTag
    clonedCell.UnselectAllowed = UnselectAllowed
    Return clonedCell
  End Function

  ''' <summary>
  ''' Modifiers are masked off first, so Shift+Right also counts as navigation. Navigation keys move
  ''' between cells, and any other key starts editing.
  ''' </summary>
  Public Overrides Function KeyEntersEditMode(e As KeyEventArgs) As Boolean
    Select Case e.KeyData And Not Keys.Modifiers
      Case Keys.PageUp, Keys.PageDown, Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down

        Return False
      Case Else

        Return True
    End Select
  End Function

  ''' <summary>
  ''' Called by the grid when editing begins. The base call runs first so that the grid's editing
  ''' control is in place before it is looked up.
  ''' </summary>
  Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
    MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)


    GetOrCreateEditingControl()


    If moSearchBoxControl IsNot Nothing Then
      moSearchBoxControl.Tag = FilterTag
      moSearchBoxControl.UnselectEnabled = UnselectAllowed
      DataBlock.FillControlList(moSearchBoxControl, New clTagHandler(FilterTag), Nothing)
      ' A new row has no value yet. It gets DefaultNewRowValue, the empty string, so the control
      ' is cleared rather than keeping the previous cell's key.
      If Value Is Nothing Then
        moSearchBoxControl.SetCurrentValue(DefaultNewRowValue)
      Else
        moSearchBoxControl.SetCurrentValue(MakeText(Value))
      End If
    End If
  End Sub
  ''' <summary>
  ''' Subscribes once per positioning call. ShowDropDownOnVisible unsubscribes itself the first time
  ''' the control turns visible.
  ''' </summary>
  Public Overrides Sub PositionEditingControl(setLocation As Boolean, setSize As Boolean, cellBounds As Rectangle, cellClip As Rectangle, cellStyle As DataGridViewCellStyle,
                                              singleVerticalBorderAdded As Boolean, singleHorizontalBorderAdded As Boolean, isFirstDisplayedColumn As Boolean, isFirstDisplayedRow As Boolean)

    MyBase.PositionEditingControl(setLocation, setSize, cellBounds, cellClip, cellStyle, singleVerticalBorderAdded, singleHorizontalBorderAdded, isFirstDisplayedColumn, isFirstDisplayedRow)

    If moSearchBoxControl IsNot Nothing Then
      AddHandler moSearchBoxControl.VisibleChanged, AddressOf ShowDropDownOnVisible
    End If


  End Sub
  ''' <summary>
  ''' Closes the drop-down as the control appears in the cell, then detaches, so later visibility
  ''' changes leave the drop-down alone.
  ''' </summary>
  Public Sub ShowDropDownOnVisible(sender As Object, e As EventArgs)
    If moSearchBoxControl IsNot Nothing AndAlso moSearchBoxControl.Visible Then
      RemoveHandler moSearchBoxControl.VisibleChanged, AddressOf ShowDropDownOnVisible
      moSearchBoxControl.DroppedDown = False
    End If

  End Sub

  ''' <summary>
  ''' Reuses the grid's current editing control when it is this type. Otherwise, for example outside
  ''' an edit when the grid has no editing control, it builds a separate instance and fills it so
  ''' lookups still work.
  ''' </summary>
  Private Function GetOrCreateEditingControl() As DataGridViewSearchBoxControl
    moSearchBoxControl = TryCast(DataGridView.EditingControl, DataGridViewSearchBoxControl)

    If moSearchBoxControl Is Nothing Then
      moSearchBoxControl = New DataGridViewSearchBoxControl()
      moSearchBoxControl.Tag = FilterTag
      DataBlock.FillControlList(moSearchBoxControl, New clTagHandler(FilterTag), Nothing)

    End If

    Return moSearchBoxControl

  End Function

  Public Overrides ReadOnly Property EditType As Type
    Get
      Return GetType(DataGridViewSearchBoxControl)
    End Get
  End Property
  Public Overrides Property ValueType As Type

    Get
      Return GetType(String)

    End Get
    Set(value As Type)
      MyBase.ValueType = value
    End Set
  End Property
  ''' <summary>
  ''' Also the value loaded into the control when the cell's Value is Nothing.
  ''' </summary>
  Public Overrides ReadOnly Property DefaultNewRowValue As Object
    Get
      Return String.Empty
    End Get
  End Property

  Public Overrides Sub DetachEditingControl()
    MyBase.DetachEditingControl()
  End Sub

  ''' <summary>
  ''' Maps the stored key to display text. A query runs only when the key differs from the cached
  ''' one. For example, key "17" is queried once and its text is cached; a later call with "17"
  ''' reuses that text, and "18" triggers a new query.
  ''' </summary>
  Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, _
      ByRef cellStyle As DataGridViewCellStyle, ByVal valueTypeConverter As TypeConverter, _
      ByVal formattedValueTypeConverter As TypeConverter, ByVal context As DataGridViewDataErrorContexts) As Object

    ' Empty keys are passed through unchanged and leave the cache untouched.
    If IsEmpty(MakeText(value)) Then
      Return value
    Else
      If MakeText(value) <> mstrLastFetchedFormatedOrigValue Then
        ' When key and display text are the same field, the key is shown as is and nothing is
        ' cached.
        If GetOrCreateEditingControl.KeyIsValue Then
          Return value
        Else
          mstrFormatedValue = GetOrCreateEditingControl.Query(MakeText(value)).Value
          mstrLastFetchedFormatedOrigValue = MakeText(value)
        End If
      End If
      Diagnostics.Trace.WriteLine("GetFormattedValue " & MakeText(value) & "=> " & mstrFormatedValue)
      ' A lookup that finds nothing yields an empty string, so Paint never receives Nothing as
      ' text.
      Return If(String.IsNullOrEmpty(mstrFormatedValue), String.Empty, mstrFormatedValue)
    End If

  End Function


  ''' <summary>
  ''' Reverse of GetFormattedValue: turns display text back into the key that is stored in the cell.
  ''' Nothing or empty text clears the cell by returning Nothing.
  ''' </summary>
  Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As TypeConverter, valueTypeConverter As TypeConverter) As Object
    If formattedValue Is Nothing Then
      Return Nothing
    End If
    If String.IsNullOrEmpty(MakeText(formattedValue)) Then
      Return Nothing
    End If

    If moSearchBoxControl.KeyIsValue Then
      Return formattedValue
    Else

      ' Looks the text up in the list; a match gives the stored key.
      Dim lKey = moSearchBoxControl.QueryKeyFromValue(formattedValue)

      If lKey IsNot Nothing Then
        Return lKey
      Else

        ' Text that matches no entry is converted by the base class to ValueType, which is String.
        Dim lReturnValue = MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
        Diagnostics.Trace.WriteLine("ParseFormattedValue " & MakeText(formattedValue) & " =>" & MakeText(lReturnValue))
        Return lReturnValue
      End If

    End If

  End Function

  ''' <summary>
  ''' Sizes the cell to its display text as measured in the grid's font, with a floor of 40 by 30
  ''' pixels. For example, text measured at 100 by 15 gives 116 by 30.
  ''' </summary>
  Protected Overrides Function GetPreferredSize(graphics As Graphics,
                                                cellStyle As DataGridViewCellStyle,
                                                rowIndex As Integer,
                                                constraintSize As Size) As Size
    ' A cell that is not yet in a grid cannot measure text, so it reports -1 by -1.
    If DataGridView Is Nothing Then
      Return New Size(-1, -1)
    End If

    If cellStyle Is Nothing Then
      Throw New ArgumentNullException("cellStyle")
    End If

    Dim preferredSize As New Size(40, 30)
    ' The preferred width is a function of the cell's text
    Dim preferredWidthForText As Integer
    Using measuringGraphics As Graphics = DataGridView.CreateGraphics()

      Dim textSize As SizeF = measuringGraphics.MeasureString(MakeText(GetFormattedValue(MakeText(Value), 0, Style, Nothing, Nothing, 0)), DataGridView.Font)
      ' Calculate the preferred width
      ' Set the minimum width
      preferredWidthForText = Math.Max(40.0F, textSize.Width + 16.0F)
      preferredSize.Width = preferredWidthForText

      ' Calculate the preferred height
      ' Set the minimum height
      preferredSize.Height = Math.Max(30.0F, textSize.Height + 10.0F)

    End Using
    Return preferredSize
  End Function

  ''' <summary>
  ''' The base paint runs first, and everything below then draws over the whole cell: back colour,
  ''' border, the selection-aware background inset by the border widths, and finally the search
  ''' chrome and text.
  ''' </summary>
  Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)

    MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)


    Using brush As New SolidBrush(cellStyle.BackColor)
      graphics.FillRectangle(brush, cellBounds)
      Me.PaintBorder(graphics, clipBounds, cellBounds, cellStyle, advancedBorderStyle)

      ' Draw the interior of the cell.            
      Using cellBackground As New SolidBrush(If((cellState And DataGridViewElementStates.Selected) <> 0, cellStyle.SelectionBackColor, cellStyle.BackColor))
        If (paintParts And DataGridViewPaintParts.Background Or DataGridViewPaintParts.SelectionBackground) <> 0 Then
          Dim background As Rectangle = cellBounds
          Dim newRect As Rectangle = MyBase.BorderWidths(advancedBorderStyle)
          background.Offset(newRect.X, newRect.Y)
          background.Width -= newRect.Right
          background.Height -= newRect.Bottom
          ' Set the background to be the cell backcolor.
          graphics.FillRectangle(cellBackground, background)
        End If


        ' Shrinks the content area by one pixel on the right and bottom and one pixel on each
        ' horizontal side, so the chrome stays inside the border.
        Dim contentBounds As Rectangle = cellBounds


        contentBounds.Width -= 1
        contentBounds.Inflate(-1, 0)
        contentBounds.Height -= 1

        ' Selection alone decides the highlighted look; keyboard focus is not checked.
        Dim bFocused = (cellState And DataGridViewElementStates.Selected) <> 0

        ' Either branch returns the rectangle left over for text. The text is drawn on one line
        ' and centred vertically in it.
        If clTheme.Current IsNot Nothing Then
          Dim textRect = clTheme.Current.DrawSearchBoxDataGrid(graphics, contentBounds, bFocused, cellStyle)
          Using lb As New SolidBrush(cellStyle.ForeColor)
            Dim fmt As New StringFormat(StringFormatFlags.NoWrap)
            fmt.LineAlignment = StringAlignment.Center

            graphics.DrawString(MakeText(formattedValue), cellStyle.Font, lb, textRect, fmt)
          End Using
        Else
          Dim textRect As Rectangle = DrawSearchBoxDataGridOld(graphics, contentBounds, bFocused, cellStyle)

          Using lb As New SolidBrush(cellStyle.ForeColor)
            Dim fmt As New StringFormat(StringFormatFlags.NoWrap)
            fmt.LineAlignment = StringAlignment.Center

            graphics.DrawString(MakeText(formattedValue), cellStyle.Font, lb, textRect, fmt)
          End Using
        End If
      End Using

    End Using

  End Sub

  ''' <summary>
  ''' Fallback chrome used when no theme is set. It draws the search icon at the right edge and a
  ''' two-pixel underline, then returns the area to the icon's left for text.
  ''' </summary>
  Public Function DrawSearchBoxDataGridOld(gfx As Graphics, rc As Rectangle, bfocused As Boolean, cellStyle As DataGridViewCellStyle) As Rectangle
    Dim bm = mimevel.res.Instances.Bitmap("search_16", False)
    ' Centres the icon vertically. For example, a 16-pixel icon in a 30-pixel row starts 7 pixels
    ' below the top.
    Dim imgHeight = Math.Min(bm.Height, rc.Height)
    Dim imgTop = rc.Top + ((rc.Height - imgHeight) \ 2)
    Dim imgRect As New Rectangle(rc.Right - bm.Width, imgTop, bm.Width, bm.Height)
    ' Clears a strip one pixel wider than the icon over the full height, so earlier text cannot
    ' show through behind it.
    gfx.FillRectangle(New SolidBrush(cellStyle.BackColor), New Rectangle(imgRect.Left, rc.Top, imgRect.Width + 1, rc.Height))
    gfx.DrawImage(bm, imgRect.Left, imgRect.Top)

    Dim textRect = rc
    textRect.Width = imgRect.Left - rc.Left
    textRect.Width -= 1
    ' Selected cells get a highlight-coloured underline, and other cells get the theme's text-box
    ' pen.
    If bfocused Then

      Using pn As New Pen(SystemColors.Highlight, 1)
        gfx.DrawLine(pn, 0, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
        gfx.DrawLine(pn, 0, rc.Bottom - 2, rc.Right - 1, rc.Bottom - 2)
      End Using
    Else
      gfx.DrawLine(clMimevel2023Theme.textboxBottomPen, 0, rc.Bottom - 2, rc.Right - 1, rc.Bottom - 2)
      gfx.DrawLine(clMimevel2023Theme.textboxBottomPen, 0, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)

    End If
    Return textRect
  End Function

  ''' <summary>
  ''' Repaints on hover changes; the same happens on mouse leave below.
  ''' </summary>
  Protected Overrides Sub OnMouseEnter(rowIndex As Integer)
    DataGridView.InvalidateCell(Me)
  End Sub

  Protected Overrides Sub OnMouseLeave(rowIndex As Integer)
    DataGridView.InvalidateCell(Me)
  End Sub

#Region "nested sub class for Editing Control"
  ''' <summary>
  ''' Editing control the grid shows over the cell. Its SelectedKey is the key that is edited.
  ''' </summary>
  Public Class DataGridViewSearchBoxControl
    Inherits ucSearchBox
    Implements IDataGridViewEditingControl

    Private dataGridViewControl As DataGridView
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

#Region "IDataGridViewEditingControl"
    Private mbKeyIsValue As Boolean?

    ''' <summary>
    ''' True when there is no separate display field: the query has at most one field, or its first
    ''' two fields are the same object. Without a query it is False. It is recomputed on every read.
    ''' </summary>
    Friend ReadOnly Property KeyIsValue As Boolean
      Get
        If DataQuery Is Nothing Then
          Return False
        End If
        mbKeyIsValue = DataQuery.Fields.Count <= 1 OrElse DataQuery.Fields(0) Is DataQuery.Fields(1)
        Return mbKeyIsValue
      End Get
    End Property

    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
      Get
        Return rowIndexNum
      End Get
      Set(ByVal value As Integer)
        rowIndexNum = value

      End Set
    End Property
    Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
      Get
        Return valueIsChanged
      End Get
      Set(ByVal value As Boolean)
        valueIsChanged = value
        Diagnostics.Trace.WriteLine("EditingControlValueChanged " & value)
      End Set
    End Property
    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl

    End Sub


    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

    ''' <summary>
    ''' Works with the raw SelectedKey, whereas GetEditingControlFormattedValue returns the
    ''' looked-up display text.
    ''' </summary>
    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
      Get
        Return SelectedKey
      End Get
      Set(value As Object)
        Diagnostics.Trace.WriteLine("EditingControlFormattedValue set SelectedKey=" & MakeText(value))
        SelectedKey = MakeText(value)

      End Set
    End Property

    ''' <summary>
    ''' Supplies the display text that the grid passes to ParseFormattedValue when it commits. That
    ''' method turns the text back into a key.
    ''' </summary>
    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
      If KeyIsValue Then
        Return SelectedKey
      Else

        Dim lValue = Query(SelectedKey).Value
        Diagnostics.Trace.WriteLine("GetEditingControlFormattedvalue SelectedKey=" & SelectedKey & " => " & lValue)
        Return lValue
      End If
    End Function
    ''' <summary>
    ''' Navigation keys always stay with the control so it can move through its list. Other keys
    ''' stay with it only when the grid does not claim them.
    ''' </summary>
    Public Function EditingControlWantsInputKey(ByVal keyData As Keys, _
     ByVal dataGridViewWantsInputKey As Boolean) As Boolean _
     Implements IDataGridViewEditingControl.EditingControlWantsInputKey

      Select Case keyData And Not Keys.Modifiers
        Case Keys.Right, Keys.Up, Keys.Down, Keys.Left, _
             Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp

          Return True
        Case Else
          Return (dataGridViewWantsInputKey = False)
      End Select
    End Function

    Public ReadOnly Property EditingPanelCursor() As Cursor _
      Implements IDataGridViewEditingControl.EditingPanelCursor
      Get
        Return MyBase.Cursor
      End Get
    End Property

    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) _
      Implements IDataGridViewEditingControl.PrepareEditingControlForEdit

      Diagnostics.Trace.WriteLine("PrepareEditingControlForEdit")
    End Sub


    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean _
     Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
      Get
        Return False
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Loads a key without reporting a change. While the lock is held, OnSelectedKeyChanged returns
    ''' at its IsLocked check, so neither the change flag nor the grid is touched.
    ''' </summary>
    Friend Sub SetCurrentValue(key As String)
      Debug.WriteLine("SetCurrentValue " & key)
      Using moSelectedKeyChangedLock.Lock
        SelectedKey = key
      End Using
    End Sub

    Private moSelectedKeyChangedLock As New clAutoLock
    ''' <summary>
    ''' Handles changes made by the user. The early return also skips the base call, so no event is
    ''' raised during SetCurrentValue.
    ''' </summary>
    Protected Overrides Sub OnSelectedKeyChanged(sender As Object, e As EventArgs, Optional ByVal bForceEventRaise As Boolean = False)
      If moSelectedKeyChangedLock.IsLocked Then
        Return
      End If

      Debug.WriteLine("OnSelectedKeyChanged " & SelectedKey)

      ' Flags the edit and marks the current cell dirty so the grid commits the new key when
      ' editing ends.
      valueIsChanged = True
      If EditingControlDataGridView IsNot Nothing Then
        EditingControlDataGridView.NotifyCurrentCellDirty(True)

      End If

      MyBase.OnSelectedKeyChanged(sender, e, bForceEventRaise)

    End Sub
  End Class
#End Region


End Class
