' Imports VisualStyles for the GroupBoxState, CheckBoxState and ComboBoxState types in the
' signatures. The interface has two kinds of members. The Draw and Paint members paint into a
' Graphics the caller passes in. The Style, Add and Set members change a control's own settings or
' handlers. The non-client members let a control ask the drawer for its border sizes and have it
' paint that area, and the mouse members pass hover changes on to the drawer.
Imports System.Windows.Forms.VisualStyles

''' <summary>
''' Draws and styles the Windows Forms controls for one theme. clTheme.Current holds the active
''' drawer; clMimevel2023Theme is the one the program brings.
''' </summary>
Public Interface IWinformsThemeDrawer
  Sub DrawBackground(gfx As Graphics, ctl As Control)
  Sub DrawTextbox(gfx As Graphics, ctl As TextBox)
  Sub DrawTextboxWithEscapeKey(ctl As ucFilterTree.ToolStripTextBoxWithEscapeKey, gfx As Graphics)
  ''' <summary>
  ''' Takes no control, only the size, border style and state flags of the date field, so the caller
  ''' must pass each value that matters for the drawing.
  ''' </summary>
  Sub DrawDateField(gfx As Graphics, ctlSize As System.Drawing.Size, ctlBorderStyle As System.Windows.Forms.BorderStyle, ctlReadOnly As Boolean, ctlFocused As Boolean, ctlEnabled As Boolean)
  ''' <summary>
  ''' oCheckbox is Nullable, so a caller can pass no check box state at all.
  ''' </summary>
  Sub DrawGroupBox(gfx As Graphics, ctl As GroupBox, rcClient As Rectangle, oStyle As GroupBoxState, oCheckbox As CheckBoxState?, bIsDesignMode As Boolean)
  Sub DrawSearchBox(gfx As Graphics, ctl As ucSearchBox)
  ''' <summary>
  ''' The only Draw member that returns a value; the caller gets back a Rectangle worked out from rc
  ''' and the cell style.
  ''' </summary>
  Function DrawSearchBoxDataGrid(gfx As Graphics, rc As Rectangle, bfocused As Boolean, cellStyle As DataGridViewCellStyle) As Rectangle
  Sub DrawMultiValueBox(gfx As Graphics, ctl As ucMultiValueBox)
  Sub DrawCheckBox(gfx As Graphics, oPoint As Point, oStyleBox As VisualStyles.CheckBoxState)
  Sub StyleTabControl(oTabCtl As ucStylableTabControl, bClosable As Boolean, bDesignMode As Boolean)
  Sub StyleTabPage(oTabPage As TabPage)
  ''' <summary>
  ''' bClosable is optional and defaults to False.
  ''' </summary>
  Sub DrawTabHeader(gfx As Graphics, tabCtl As TabControl, activeForm As Form, Optional bClosable As Boolean = False)
  Sub DrawFilterTree(gfx As Graphics, ft As ucFilterTree)
  Sub DrawComboBox(gfx As Graphics, ctl As ComboBox, bFocused As Boolean)
  Sub DrawComboBoxDropdownButton(gfx As Graphics, ctl As Control, bIsDroppedDown As Boolean, bFocused As Boolean)
  Sub DrawDropDownButton(gfx As Graphics, rectButton As Rectangle, oButtonState As VisualStyles.ComboBoxState)
  Sub DrawFocus(gfx As Graphics, rc As Rectangle, bfocused As Boolean)
  Sub StyleControl(ctl As Control)
  Sub StyleRibbon(oribbon As ucRibbon)
  Sub StyleCustomCheckbox(oCheckbox As System.Windows.Forms.CheckBox, Optional bChild As Boolean = False)
  Sub StyleButton(obutton As Button)
  Sub StyleDataGridView(dgv As DataGridView)
  Sub StyleFlyGrid(oFlyGrid As ucFlyGrid)
  ''' <summary>
  ''' The returned Padding gives one border width per side of the control's non-client area.
  ''' </summary>
  Function GetNcAreaBorderSizes(ctl As Control) As Padding
  ''' <summary>
  ''' Returns a Boolean to the caller, which tells whether the drawer painted the non-client area.
  ''' </summary>
  Function DoNcPaint(gfxNC As Graphics, ctl As Control, Optional bFocused As Boolean = False) As Boolean
  Function GetControlStyles(ctl As Control) As ControlStyles
  Sub ResizeColumns(colDgv As DataGridViewColumn(), nWidth As Integer)
  Sub AddEventHandlers(ctl As Control)
  Sub PaintCheckBox(oCheckBox As Control, e As System.Windows.Forms.PaintEventArgs)
  Sub PaintRadioButton(oRadio As Control, e As System.Windows.Forms.PaintEventArgs)
  Function GetDefaultFont() As Font
  Sub SetBackColor(ctl As Control, oColor As Color)
  Sub OnMouseEnter(ctl As Control)
  Sub OnMouseLeave(ctl As Control)
  Sub DrawSplitter(pe As System.Windows.Forms.PaintEventArgs, oSplitterCtl As System.Windows.Forms.Panel, clientRectangle As System.Drawing.Rectangle, oOrientation As System.Windows.Forms.Orientation)
End Interface
