' Shows the ownership structure of the current Mandator as an owner-drawn, multi-column tree, with
' filters for date, Mandator types and reasons, and a slider that sets how deep the tree is
' expanded. EnterPane loads the filter lists, resets the date and calls CalculateStructure.
' CalculateStructure builds a clMandatorTree, wraps each entry in a clMandatorTreeNode, and lets
' CreateStructure link children under parents and add the roots. clMandatorTreeView draws every
' row through the shared DrawMandatorTreeNode, using shared brushes, a shared StringFormat, a
' shared row counter and the shared CurrentMandatorId. Column boundaries are kept as percentages
' of the control width, can be dragged with the mouse, and are saved to the registry.
Imports Microsoft.Extensions.Logging

Public Class frmMandatorStruktur
    Inherits frmDataPaneForm

    ''' <summary>
    ''' The explorer reference is stored before InitializeComponent runs, and Initialized is set
    ''' only after the designer controls exist.
    ''' </summary>
    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)

        'Der Aufruf ist für den Windows Form-Designer erforderlich.
        Me.DataExplorer = ctrDataExplorer
        Me.InitializeComponent()
        Me.Initialized = True
    End Sub

    Public WithEvents DataExplorer As ucDataExplorer

    ''' <summary>
    ''' TreeView that paints each node as a table row. The node name sits on the left, and one
    ''' right-aligned value column follows for each field. Column boundaries are percentages of the
    ''' control width that the user can drag.
    ''' </summary>
    Public Class clMandatorTreeView
        Inherits TreeView
        ''' <summary>
        ''' Used as the registry section for the column widths and as the tag for logged drawing
        ''' errors.
        ''' </summary>
        Const strTag As String = "frmMandatorStruktur"
        Const strSubTag As String = "ColWidth"

        ''' <summary>Spaltenbreiten in Prozent</summary>
        Private mColumns(clMandatorTree.clMandatorTreeInfo.FieldCount) As Integer

        ''' <summary>
        ''' Pixels by which each value rectangle is shifted left. Right-aligned text therefore ends
        ''' this far before the next divider line.
        ''' </summary>
        Private Const mclSpacer As Integer = 3
        Public Sub New()
            MyBase.New()

            Me.DrawMode = TreeViewDrawMode.OwnerDrawText

            Me.AllowDrop = True

            ' Each boundary is read from the registry under ColWidth1, ColWidth2 and so on, with
            ' GetDefaultColWidth as the fallback. Because the Columns setter also writes to the
            ' registry, loading writes every value back at once.
            For iCnt As Integer = 1 To clMandatorTree.clMandatorTreeInfo.FieldCount
                Me.Columns(iCnt) = mdRegistry.GetSetting(strTag, GetDefaultColWidth(iCnt), String.Concat(strSubTag, CStr(iCnt)), 0)
            Next

            ' The brushes are shared by all instances and created only by the first constructor
            ' that finds them empty. A later tree with a different ForeColor still uses the first
            ' brush.
            If BrushFC Is Nothing Then BrushFC = New Drawing.SolidBrush(Me.ForeColor)
            If BrushCurrentNode Is Nothing Then BrushCurrentNode = New Drawing.SolidBrush(PrimaryColor.GetColorScheme)
            If BrushWhite Is Nothing Then BrushWhite = New Drawing.SolidBrush(Color.White)
            If BrushSelection Is Nothing Then BrushSelection = New Drawing.SolidBrush(PrimaryColor.GetSelctionColor)
            If BrushLightGray Is Nothing Then BrushLightGray = New Drawing.SolidBrush(Color.FromArgb(255, 249, 249, 249))
        End Sub
        ''' <summary>
        ''' Restores the default percentages. The Columns setter already saves each value, and the
        ''' explicit SetSetting writes the same default again.
        ''' </summary>
        Public Sub SetDefaultColumns()
            For iCnt As Integer = 1 To clMandatorTree.clMandatorTreeInfo.FieldCount
                Me.Columns(iCnt) = GetDefaultColWidth(iCnt)
                mdRegistry.SetSetting(strTag, GetDefaultColWidth(iCnt), String.Concat(strSubTag, CStr(iCnt)))
            Next
        End Sub
        ''' <summary>
        ''' Linear default layout. Index 1 gives 18 percent, index 2 gives 26, and index 10 gives
        ''' 90.
        ''' </summary>
        Private Function GetDefaultColWidth(ByVal nIndex As Integer) As Integer
            Return 10 + 8 * nIndex
        End Function

        ''' <summary>
        ''' Default property, so tree(i) reads or writes boundary i. Every write is saved to the
        ''' registry immediately, including each step of a drag.
        ''' </summary>
        Default Public Property Columns(ByVal i As Integer) As Integer
            Get
                Return mColumns(i)
            End Get
            Set(ByVal value As Integer)
                mColumns(i) = value
                mdRegistry.SetSetting(strTag, value, String.Concat(strSubTag, i.ToString))
            End Set
        End Property
        ''' <summary>
        ''' Changes a boundary in memory only, without the registry write that the Columns setter
        ''' performs.
        ''' </summary>
        Friend Sub SetInternalColumn(ByVal i As Integer, ByVal value As Integer)
            mColumns(i) = value
        End Sub

        ''' <summary>
        ''' Only visible nodes are painted. The live boundary array and the current pixel width are
        ''' passed to the shared drawing routine.
        ''' </summary>
        Protected Overrides Sub OnDrawNode(ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs)
            If e.Node.IsVisible Then DrawMandatorTreeNode(e, Me.Width, mColumns, Me.Font)
        End Sub

        ''' <summary>
        ''' Shared painter for one row. It fills the background, draws the separator line and the
        ''' name text, then collects label and value pairs in DisplayList and draws one
        ''' right-aligned cell per pair. Header rows show the labels instead of the values. Each
        ''' pixel position comes from width \ 100 * percent, so with a width of 850 each percent is
        ''' 8 pixels and 100 percent maps to 800.
        ''' </summary>
        Public Shared Sub DrawMandatorTreeNode(ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs, ByVal width As Integer, ByVal Columns() As Integer, ByVal Font As Font)
            Try
                Dim Node As clMandatorTreeNode = CType(e.Node, clMandatorTreeNode)
                Dim r As Rectangle

                ' Can draw on client or entire window (including scroll bars):
                r = New Rectangle(e.Bounds.Left, e.Bounds.Top, Node.TreeView.ClientSize.Width, e.Bounds.Height)

                ' Selected data rows get the selection fill. All other rows alternate light gray
                ' and white by the shared nDrawnNodeCount. That counter grows with every paint of
                ' every tree and is never reset here, so the stripe follows draw order rather than
                ' row position.
                If Node.IsSelected AndAlso Not Node.IsHeaderNode Then
                    e.Graphics.DrawRectangle(New Drawing.Pen(BrushSelection), r)
                    e.Graphics.FillRectangle(BrushSelection, r)
                Else
                    If clMandatorTreeView.nDrawnNodeCount Mod 2 = 0 Then
                        e.Graphics.DrawRectangle(New Drawing.Pen(BrushLightGray), r)
                        e.Graphics.FillRectangle(BrushLightGray, r)
                    Else
                        e.Graphics.DrawRectangle(New Drawing.Pen(BrushWhite), r)
                        e.Graphics.FillRectangle(BrushWhite, r)
                    End If
                    clMandatorTreeView.nDrawnNodeCount += 1
                End If

                'Trennlinie zwischen den Zeilen
                If Not Node.IsHeaderNode Then
                    ' One-pixel line across the whole client width at the bottom edge of the row,
                    ' under every data row.
                    r = New Rectangle(Node.TreeView.ClientRectangle.Left, e.Bounds.Bottom, Node.TreeView.ClientSize.Width, 1)
                    e.Graphics.DrawRectangle(New Drawing.Pen(BrushLightGray), r)
                    e.Graphics.FillRectangle(BrushLightGray, r)
                End If

                ' The row whose text equals CurrentMandatorId, set in EnterPane, is highlighted
                ' with the scheme color unless it is selected. The name rectangle ends at boundary
                ' 1. With a width of 850, Columns(1)=18 and an indent of 40, it is 18*8-40 = 104
                ' pixels wide.
                If Node.Text.Equals(CurrentMandatorId) Then
                    If Node.IsSelected Then
                        e.Graphics.DrawString(If(Node.IsHeaderNode, _T("Mandant"), Node.Text), Font, New Drawing.SolidBrush(PrimaryColor.GetTextSelectionColor), New Drawing.RectangleF(e.Bounds.Left, e.Bounds.Top, Columns(1) * (width \ 100) - e.Bounds.Left, e.Bounds.Height - 1), sfNoWrap)
                    Else
                        e.Graphics.DrawString(If(Node.IsHeaderNode, _T("Mandant"), Node.Text), Font, BrushCurrentNode, New Drawing.RectangleF(e.Bounds.Left, e.Bounds.Top, Columns(1) * (width \ 100) - e.Bounds.Left, e.Bounds.Height - 1), sfNoWrap)
                    End If
                Else
                    If Node.IsSelected AndAlso Not Node.IsHeaderNode Then
                        e.Graphics.DrawString(Node.Text, Font, New Drawing.SolidBrush(PrimaryColor.GetTextSelectionColor), New Drawing.RectangleF(e.Bounds.Left, e.Bounds.Top, Columns(1) * (width \ 100) - e.Bounds.Left, e.Bounds.Height - 1), sfNoWrap)
                    Else
                        e.Graphics.DrawString(If(Node.IsHeaderNode, _T("Mandant"), Node.Text), Font, BrushFC, New Drawing.RectangleF(e.Bounds.Left, e.Bounds.Top, Columns(1) * (width \ 100) - e.Bounds.Left, e.Bounds.Height - 1), sfNoWrap)
                    End If
                End If

                ' Maps each translated column label to its formatted value. The loop below draws
                ' the entries in enumeration order, one per column, starting with the level.
                Dim DisplayList As New Dictionary(Of String, String)
                Dim IndirectShareMaxLevel As Boolean = False

                DisplayList.Add(_T("Ebene"), MakeText(Node.MandatorInfo.Level))

                ' For each configured field, the matching FieldData entry is found by FieldID and
                ' formatted by type. Floats get two decimals and H1801 gets four, integers and
                ' booleans go through MakeText, dates use the short date format, and timestamps
                ' use a fixed day.month.year time pattern.
                For Each FName As mdFieldmap.FieldMap.Entry In clMandatorTree.clMandatorTreeInfo.Fields
                    Dim FValue As String = ""

                    Dim currentField As clRowData.clFieldData

                    Select Case FName.FieldType
                        Case mdFieldmap.enFieldType.enString
                            currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                            FValue = currentField.ValueString
                        Case mdFieldmap.enFieldType.enFloat
                            ' This field also sets a flag, so that an extra indirect-share column
                            ' is inserted directly after it in the same pass.
                            If FName.FieldID = "H1801" Then
                                IndirectShareMaxLevel = True
                                currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                                FValue = String.Format("{0:N4}", currentField.ValueDecimal)
                            Else
                                currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                                FValue = String.Format("{0:N2}", currentField.ValueDecimal)
                            End If
                        Case mdFieldmap.enFieldType.enDate
                            currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                            Dim datum = currentField.ValueDate
                            FValue = datum.ToShortDateString
                        Case mdFieldmap.enFieldType.enInt
                            currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                            FValue = MakeText(currentField.ValueInteger)
                        Case mdFieldmap.enFieldType.enBool
                            currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                            FValue = MakeText(currentField.ValueBoolean)
                        Case mdFieldmap.enFieldType.enTimeStamp
                            currentField = Node.MandatorInfo.FieldData.Find(Function([field]) [field].FieldID = FName.FieldID)
                            Dim datum = currentField.ValueDate
                            FValue = datum.ToString("dd.MM.yyyy HH:mm:ss")
                    End Select

                    ' When two fields share a translated label, the second one gets the table's
                    ' friendly name in parentheses so that the dictionary key stays unique. A
                    ' third clash on the extended key would make Add throw, which the Catch below
                    ' logs.
                    If DisplayList.ContainsKey(_T(FName.FriendlyName)) Then
                        DisplayList.Add(_T(String.Concat(FName.FriendlyName, " (", FName.Table.FriendlyName, ")")), FValue)
                    Else
                        DisplayList.Add(_T(FName.FriendlyName), FValue)
                    End If

                    If IndirectShareMaxLevel Then
                        DisplayList.Add(_T("Indirekter Anteil"), String.Format("{0:N4}", Node.MandatorInfo.IndirectShare))
                        IndirectShareMaxLevel = False
                    End If
                Next

                ' nColumn starts at 0 for the level entry. Cell k spans from boundary k to
                ' boundary k+1. With a width of 850, Columns(2)=26 and Columns(3)=34, cell 2
                ' starts at 208-3 pixels and is 64 pixels wide.
                Dim nPos As Decimal = 0
                Dim nColumn As Integer = 0
                For Each kvp As KeyValuePair(Of String, String) In DisplayList
                    nPos = width \ 100 * Columns(nColumn)

                    ' sfNoWrap is shared with the name drawing above. It is switched to right
                    ' alignment for the value cells and set back to Near below, so that the next
                    ' row's name is drawn left-aligned again.
                    sfNoWrap.Alignment = StringAlignment.Far
                    If Node.IsSelected AndAlso Not Node.IsHeaderNode Then
                        e.Graphics.DrawString(kvp.Value, Font, New Drawing.SolidBrush(PrimaryColor.GetTextSelectionColor), New Drawing.RectangleF(nPos - mclSpacer, e.Bounds.Top, (Columns(nColumn + 1) - Columns(nColumn)) * (width \ 100), e.Bounds.Height - 1), sfNoWrap)
                    Else
                        e.Graphics.DrawString(If(Node.IsHeaderNode, kvp.Key, kvp.Value), Font, BrushFC, New Drawing.RectangleF(nPos - mclSpacer, e.Bounds.Top, (Columns(nColumn + 1) - Columns(nColumn)) * (width \ 100), e.Bounds.Height - 1), sfNoWrap)
                    End If
                    e.Graphics.DrawLine(System.Drawing.SystemPens.ScrollBar, nPos, e.Bounds.Top, nPos, e.Bounds.Bottom)
                    nColumn += 1
                Next
                ' Closing divider at the boundary after the last drawn cell.
                nPos = width \ 100 * Columns(nColumn)
                e.Graphics.DrawLine(System.Drawing.SystemPens.ScrollBar, nPos, e.Bounds.Top, nPos, e.Bounds.Bottom)

                sfNoWrap.LineAlignment = StringAlignment.Near
                sfNoWrap.Alignment = StringAlignment.Near
                ' The header row has no image, so the indent area left of its bounds is painted
                ' white.
                If Node.IsHeaderNode Then
                    Dim HeaderArea As New Rectangle(0, 0, e.Bounds.Left, e.Bounds.Height)
                    e.Graphics.DrawRectangle(New Drawing.Pen(BrushWhite), HeaderArea)
                    e.Graphics.FillRectangle(BrushWhite, HeaderArea)
                End If
            Catch ex As Exception
                mdTracer.Trace(LogLevel.Error, strTag, ex.ToString(), "")
            End Try

        End Sub
        ''' <summary>
        ''' The reversible line is drawn by XOR, so drawing it again erases it. Clearing
        ''' draggedLineStart stops later erase calls, and Refresh repaints the control.
        ''' </summary>
        Private Sub clMandatorTreeView_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
            DrawReversibleLine() ' Clean it up
            draggedLineStart = Point.Empty
            Me.Refresh() ' Make sure no line artifacts remain behind - yes, we have to invalidate everything
        End Sub

        Private Sub clMandatorTreeView_DragLeave(sender As Object, e As EventArgs) Handles Me.DragLeave
            DrawReversibleLine() ' Clean it up
            draggedLineStart = Point.Empty
        End Sub

        ''' <summary>
        ''' The drag payload is the boundary index from MouseDown. The new position is the mouse X
        ''' as a percentage of the width. With p.X=300 and a width of 850 that is 35.3, converted by
        ''' MakeInt. It is accepted only between the previous boundary and two below the next one;
        ''' the last boundary is capped by Me.Width instead.
        ''' </summary>
        Private Sub clMandatorTreeView_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragOver
            Dim iCol As Integer = MakeInt(e.Data.GetData(GetType(Integer)))
            If iCol > 0 Then
                Dim p As Point = PointToClient(New Point(e.X, e.Y))
                Dim iMin As Integer = Me.Columns(iCol - 1)
                Dim iMax As Integer = Me.Width
                If iCol < mColumns.GetUpperBound(0) Then iMax = Me.Columns(iCol + 1) - 2
                Dim iPos As Integer = MakeInt(p.X / Me.Width * 100)
                If iPos >= iMin AndAlso iPos <= iMax Then
                    If Me.Columns(iCol) <> iPos Then
                        Me.Columns(iCol) = iPos
                        e.Effect = DragDropEffects.Move

                        ' The old guide line is erased, the new screen coordinates spanning the
                        ' control height are stored, and the line is drawn again at the new
                        ' position.
                        DrawReversibleLine() ' Erase the current line
                        draggedLineStart = PointToScreen(New Point(p.X, 0))
                        draggedLineEnd = PointToScreen(New Point(p.X, Me.Height))
                        DrawReversibleLine() ' Draw the current line
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Keeps the split cursor during the drag instead of the default drag-and-drop cursors.
        ''' </summary>
        Private Sub clMandatorTreeView_DragOver(sender As Object, e As GiveFeedbackEventArgs) Handles Me.GiveFeedback
            e.UseDefaultCursors = False
            Me.Cursor = Cursors.VSplit
        End Sub
        ''' <summary>
        ''' Pressing on a boundary starts a drag carrying its index, and DoDragDrop does not return
        ''' until the drag ends. The DragOver handler then moves the boundary.
        ''' </summary>
        Private Sub clMandatorTreeView_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
            Dim iCol As Integer = ColHit(e.X)
            If iCol > -1 Then Me.DoDragDrop(iCol, DragDropEffects.Move)
        End Sub

        ''' <summary>
        ''' With no button held, hovering shows the split cursor only while the mouse is on a
        ''' boundary.
        ''' </summary>
        Private Sub clMandatorTreeView_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
            If e.Button = MouseButtons.None Then
                If ColHit(e.X) > -1 Then
                    Me.Cursor = Cursors.VSplit
                Else
                    Me.Cursor = Cursors.Arrow
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the first boundary from 1 upward whose pixel position is within one pixel of x,
        ''' or -1 if there is none. With a width of 850 and Columns(1)=18, x from 143 to 145 hits
        ''' boundary 1. Boundary 0 is never a hit.
        ''' </summary>
        Private Function ColHit(ByVal x As Integer) As Integer
            For i As Integer = 1 To mColumns.GetUpperBound(0)
                Dim bounds As Integer = Me.Width \ 100 * Me.Columns(i)
                If System.Math.Abs(x - bounds) < 2 Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' A start point with Y of 0, as set by Point.Empty, means no guide line is on screen, so
        ''' nothing is drawn.
        ''' </summary>
        Private Sub DrawReversibleLine()
            If draggedLineStart.Y > 0 Then
                ControlPaint.DrawReversibleLine(draggedLineStart, draggedLineEnd, SystemColors.Control)
            End If
        End Sub

        ''' <summary>
        ''' Screen coordinates of the guide line currently drawn during a column drag.
        ''' </summary>
        Private draggedLineStart As Point, draggedLineEnd As Point

        ''' <summary>
        ''' Shared by all tree instances and by the shared painter, and created once in the
        ''' constructor.
        ''' </summary>
        Private Shared BrushFC As Drawing.SolidBrush = Nothing
        Private Shared BrushCurrentNode As Drawing.SolidBrush = Nothing
        Private Shared BrushWhite As Drawing.SolidBrush = Nothing
        Private Shared BrushSelection As Drawing.SolidBrush = Nothing
        Private Shared BrushLightGray As Drawing.SolidBrush = Nothing
        ''' <summary>
        ''' NoWrap keeps each cell on one line. The painter changes its alignment while drawing each
        ''' row.
        ''' </summary>
        Private Shared sfNoWrap As New StringFormat(StringFormatFlags.NoWrap)

        ''' <summary>
        ''' Running count of painted non-selected rows, used only to choose the stripe color.
        ''' </summary>
        Private Shared nDrawnNodeCount As Integer = 0
    End Class

    Private mstrBlockEvents As String = vbNullChar
    Private mstrBlockReasonEvents As String = vbNullChar
    Private mdBlockEvents As Date? = Nothing
    ''' <summary>
    ''' mnMaxLevel becomes the slider maximum after each build. mnAutoExpand is the expansion depth,
    ''' starting at 2, and is kept across rebuilds.
    ''' </summary>
    Dim mnMaxLevel As Integer = 1
    Dim mnMinLevel As Integer = 0
    Dim mnAutoExpand As Integer = 2
    Private moCT As clMandatorTree
    Dim datum As Date
    ''' <summary>
    ''' Set to the current time whenever SetMetaValues fills the header fields.
    ''' </summary>
    Public Property SortDate() As DateTime
        Get
            Return datum
        End Get
        Set(ByVal Value As DateTime)
            datum = Value
        End Set
    End Property

    ''' <summary>
    ''' Controls are translated before the title is set, so the title uses the translated text.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        Me.SetTitle(_T("Struktur"))
    End Sub

    ''' <summary>
    ''' Fills the bound controls from the H0 row of the data block, then refreshes the user, time,
    ''' name and Mandator fields.
    ''' </summary>
    Public Overrides Sub Fill(ByVal nMode As clDataBlock.enFillMode)
        MyBase.Fill(nMode)
        DataBlock.FillControls(Me.Controls, nMode, DataBlock.GetRow("H0", False))
        SetMetaValues()
    End Sub

    ''' <summary>
    ''' Blocks re-entry while EnterPane is rebuilding, for example when a control event fires during
    ''' the build.
    ''' </summary>
    Private mbBlockUpdates As Boolean = False

    ''' <summary>
    ''' Order matters here. CurrentMandatorId is set before the build so that the painter can
    ''' highlight that row. The filter lists are loaded and the date is reset to today before
    ''' CalculateStructure reads them. The Finally block releases the guard even after an error.
    ''' </summary>
    Public Overrides Sub EnterPane()
        If Not mbBlockUpdates Then
            Try
                mbBlockUpdates = True
                MyBase.EnterPane()
                CurrentMandatorId = DataBlock.GetUniqueID("H0")

                mvTypes.LoadWithArray(LookupList.GetList("MandatorStructureType").Select(Function(Entry) Entry.Key).ToArray)
                mvReasons.LoadWithArray(LookupList.GetList("TimeseriesReason").Select(Function(Entry) Entry.Key).ToArray)

                Call SetDate()

                Call CalculateStructure()

                SetMetaValues()

                lblShowLevel.Text = _TF("bis Ebene {0}", trackLevel.Value.ToString)
            Catch exc As Exception
                ShowError(exc)
            Finally
                mbBlockUpdates = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shared so that the shared painter in clMandatorTreeView can read it without a form
    ''' reference.
    ''' </summary>
    Private Shared Property CurrentMandatorId As String

    Public Overrides Sub LeavePane()
        MyBase.LeavePane()
    End Sub

    ''' <summary>
    ''' Counts rows on screen recursively: each node counts once, and its children count only when
    ''' it is expanded. Two roots, where the first is expanded with three collapsed children, give
    ''' 5.
    ''' </summary>
    Private Function getVisibleRowCount(ByVal parentNodes As TreeNodeCollection) As Integer
        Dim nCount As Integer = 0
        For Each oNode As clMandatorTreeNode In parentNodes
            nCount += 1
            If oNode.IsExpanded Then
                nCount += getVisibleRowCount(oNode.Nodes)
            End If
        Next
        Return nCount
    End Function

    ''' <summary>
    ''' With a custom theme, the non-client frames of the three group boxes are painted through
    ''' their window DC. The drawing is offset by the theme's border sizes, and each DC is released
    ''' after its Graphics is disposed.
    ''' </summary>
    Private Sub frmMandatorStrukur_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If clTheme.IsSystemTheme = False Then
            'Darstellung der Gruppen linke Seite
            Dim oHdc As IntPtr = GetWindowDC(groupMetaInfos.Handle)
            Using oG As Graphics = Graphics.FromHdc(oHdc)
                Dim oPadding As Padding = clTheme.Current.GetNcAreaBorderSizes(Me)
                oG.TranslateTransform(oPadding.Left, oPadding.Top)
                DrawThemedGroupbox(oG, True, groupMetaInfos)
            End Using
            ReleaseDC(groupMetaInfos.Handle, oHdc)

            'Darstellung der Gruppe Anzeigelevel
            oHdc = GetWindowDC(groupShowLevel.Handle)
            Using oG As Graphics = Graphics.FromHdc(oHdc)
                Dim oPadding As Padding = clTheme.Current.GetNcAreaBorderSizes(Me)
                oG.TranslateTransform(oPadding.Left, oPadding.Top)
                DrawThemedGroupbox(oG, True, groupShowLevel)
            End Using
            ReleaseDC(groupShowLevel.Handle, oHdc)

            'Darstellung der Gruppe rechte Seite
            oHdc = GetWindowDC(groupSpecialSettings.Handle)
            Using oG As Graphics = Graphics.FromHdc(oHdc)
                Dim oPadding As Padding = clTheme.Current.GetNcAreaBorderSizes(Me)
                oG.TranslateTransform(oPadding.Left, oPadding.Top)
                DrawThemedGroupbox(oG, True, groupSpecialSettings)
            End Using
            ReleaseDC(groupSpecialSettings.Handle, oHdc)
        End If

    End Sub

    Private Declare Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As IntPtr
    Private Declare Function GetWindowDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr

    ''' <summary>
    ''' Rebuilds the tree with the current filters and date.
    ''' </summary>
    Public Sub btnRefresh_Click() Handles btnRefresh.Click
        CalculateStructure()
    End Sub

    Public Sub btnReset_Click() Handles btnReset.Click
        ' The column widths are reset only when ShowInfo returns 1000. The filters and the date
        ' are cleared in every case, and the tree is rebuilt.
        If ShowInfo(_T("Ansicht zurücksetzen"), _T("Soll die Ansicht der Spalten auf den Standard zurückgesetzt werden?"), Nothing, Nothing, {_T("Ja"), _T("Nein")}) = 1000 Then
            treStructure.SetDefaultColumns()
        End If

        mvReasons.SelectedValues = String.Empty
        mvTypes.SelectedValues = String.Empty
        ucDate.DateValue = Date.Today

        CalculateStructure()
    End Sub

    ''' <summary>
    ''' Clears a warning by setting the result to the not-checked state.
    ''' </summary>
    Private Sub ResetValidationResult(ByVal oResult As ucCustomFormValidationResult)
        oResult.ValidationResult = New clControlValidatorResult(String.Empty, clControlValidatorResult.enValidationResult.enNotChecked)
    End Sub

    ''' <summary>
    ''' Changing a filter does not rebuild the tree. It only shows a warning, which
    ''' CalculateStructure clears after the next rebuild.
    ''' </summary>
    Public Sub ucDate_Change() Handles ucDate.Changed
        valDate.ValidationResult = New clControlValidatorResult(_T("Das Filterdatum wurde angepasst, der Strukturbaum muss neu geladen werden, um die Anpassung zu verarbeiten"), clControlValidatorResult.enValidationResult.enWarn)
    End Sub

    Public Sub mvReasons_Change() Handles mvReasons.Changed
        valReasons.ValidationResult = New clControlValidatorResult(_T("Die gefilterten Anlässe wurden angepasst, der Strukturbaum muss neu geladen werden, um die Anpassung zu verarbeiten"), clControlValidatorResult.enValidationResult.enWarn)
    End Sub

    Public Sub mvTypes_Change() Handles mvTypes.Changed
        valTypes.ValidationResult = New clControlValidatorResult(_T("Die gefilterten Mandantentypen wurden angepasst, der Strukturbaum muss neu geladen werden, um die Anpassung zu verarbeiten"), clControlValidatorResult.enValidationResult.enWarn)
    End Sub

    ''' <summary>
    ''' Recomputes the whole tree. The form is disabled with a wait cursor, the clMandatorTree is
    ''' built once and reused, BuildTree runs under a progress dialog, the nodes are wrapped and
    ''' linked, and the expansion depth is applied. Errors are shown, and the Finally block always
    ''' re-enables the form.
    ''' </summary>
    Public Sub CalculateStructure()
        Try
            Dim strBMRID As String = DataBlock.GetUniqueID("H0")

            Me.Cursor = Cursors.WaitCursor
            Me.Enabled = False

            treStructure.ImageList = mdGlobals.IconStore.GetImageList()
            treStructure.Nodes.Clear()

            Static strBlockEvents As String = String.Empty

            If moCT Is Nothing Then
                moCT = New clMandatorTree(Me.DataBlock)
                strBlockEvents = String.Empty
            End If

            ' The progress dialog is closed in the Finally block, so an exception in BuildTree
            ' does not leave it open.
            Dim oProgress As New clProgressCallback(1)
            Try
                oProgress.ShowDialog(Me)
                oProgress.Start()
                oProgress.Message = _T("Die Mandantenstruktur wird berechnet.")


                ' The filters are comma-separated selections with empty parts dropped. An empty
                ' selection passes an empty array, and a missing date falls back to today.
                Dim FilterReasons As String() =
                    If(IsNotEmpty(mvReasons.SelectedValues),
                    mvReasons.SelectedValues.Split({","c}, StringSplitOptions.RemoveEmptyEntries),
                    {})

                ' ########################################
                ' Structure build

                If IsEmpty(mvTypes.SelectedValues) Then
                    moCT.BuildTree(Me.DataBlock, strBMRID, oProgress, ucDate.DateValue.GetValueOrDefault(Today), {}, FilterReasons)
                Else
                    moCT.BuildTree(Me.DataBlock, strBMRID, oProgress, ucDate.DateValue.GetValueOrDefault(Today), mvTypes.SelectedValues.Split({","c}, StringSplitOptions.RemoveEmptyEntries), FilterReasons)
                End If

                ' ########################################
            Finally
                oProgress.Done(True)
            End Try

            Dim TreeNodes As New List(Of clMandatorTreeNode)

            ' The header node is added first so that it stays the top row. CreateStructure appends
            ' the roots after it.
            treStructure.Nodes.Add(New clMandatorHeaderTreeNode)

            ' walk over all
            For Each TreeNodeInfo As clMandatorTree.clMandatorTreeInfo In moCT.TreeNodes
                Dim TreeNode As New clMandatorTreeNode(TreeNodeInfo.Mandator, TreeNodeInfo)
                TreeNodes.Add(TreeNode)
            Next

            ' The tree is filled only if the current Mandator appears among the built entries.
            ' Otherwise an error is shown and only the header row remains, but the filter warnings
            ' are still cleared below.
            If TreeNodes.Find(Function(oTestNode) oTestNode.MandatorName = strBMRID) IsNot Nothing Then
                treStructure.BeginUpdate()
                ' add to tree
                CreateStructure(TreeNodes, treStructure)

                ' update UI
                ShowHideNodes(treStructure.Nodes, mnAutoExpand)

                treStructure.EndUpdate()

                ' The slider range follows the deepest level found, and the kept depth is clamped
                ' to it.
                trackLevel.Maximum = mnMaxLevel
                trackLevel.Value = Min(mnAutoExpand, trackLevel.Maximum)
            Else
                ShowError(_TF("Für den Mandanten {0} wurde kein Eintrag im Mandantenbaum gefunden.", strBMRID))
            End If

            ResetValidationResult(valDate)
            ResetValidationResult(valTypes)
            ResetValidationResult(valReasons)

        Catch exc As Exception
            ShowError(exc)
        Finally
            Me.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Tree node that carries one structure entry. Equals and GetHashCode compare the eight key
    ''' values of MandatorInfo rather than the reference, which lets List.Contains and ContainsNode
    ''' recognise the same entry in clones.
    ''' </summary>
    <DebuggerDisplay("clMandatorTreeNode Text={Text} ParentMandator={MandatorInfo.ParentMandator} Type={MandatorInfo.ShareType} Level={MandatorInfo.Level}")>
    Private Class clMandatorTreeNode
        Inherits TreeNode

        Public MandatorName As String = ""
        Public TreeLevel As Integer = 0
        Public MandatorInfo As clMandatorTree.clMandatorTreeInfo
        Public ParentNode As clMandatorTreeNode
        Public Brush As Drawing.Brush

        ''' <summary>
        ''' Entries with a non-empty Einheitsgesellschaft value get the warning icon and an
        ''' explanatory tooltip. TreeLevel copies the entry's level, which ShowHideNodes uses.
        ''' </summary>
        Public Sub New(ByVal strText As String, ByVal oMandatorInfo As clMandatorTree.clMandatorTreeInfo)
            If IsNotEmpty(oMandatorInfo.Einheitsgesellschaft) Then
                Me.ImageKey = "warning"
                Me.ToolTipText = _TF("Einheitsgesellschaft oder Schleife in der Struktur mit Mandant {0}", oMandatorInfo.Einheitsgesellschaft)
            Else
                Me.ImageKey = "mandator"
            End If
            Me.Text = strText
            MandatorName = strText

            Me.SelectedImageKey = Me.ImageKey
            Me.MandatorInfo = oMandatorInfo
            Me.TreeLevel = oMandatorInfo.Level
        End Sub

        ''' <summary>
        ''' Deep copy of the subtree, so that one entry can appear under several parents. Each child
        ''' is cloned recursively, while the MandatorInfo object is the same reference, not a copy.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim oClone As New clMandatorTreeNode(Me.Text, Me.MandatorInfo)

            For Each oNode As TreeNode In Me.Nodes
                oClone.Nodes.Add(CType(oNode, clMandatorTreeNode).Clone())
            Next

            oClone.MandatorName = Me.MandatorName
            oClone.MandatorInfo = Me.MandatorInfo

            Return oClone
        End Function

        ''' <summary>
        ''' Two nodes are equal when Mandator, parent, reason, share type, level, validity range and
        ''' unit all match. Any other type of object is never equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is clMandatorTreeNode Then
                Dim oNode As clMandatorTreeNode = CType(obj, clMandatorTreeNode)
                If Me.MandatorInfo.Mandator <> oNode.MandatorInfo.Mandator Then
                    Return False
                ElseIf Me.MandatorInfo.ParentMandator <> oNode.MandatorInfo.ParentMandator Then
                    Return False
                ElseIf Me.MandatorInfo.Reason <> oNode.MandatorInfo.Reason Then
                    Return False
                ElseIf Me.MandatorInfo.ShareType <> oNode.MandatorInfo.ShareType Then
                    Return False
                ElseIf Me.MandatorInfo.Level <> oNode.MandatorInfo.Level Then
                    Return False
                ElseIf Me.MandatorInfo.ValidFrom <> oNode.MandatorInfo.ValidFrom Then
                    Return False
                ElseIf Me.MandatorInfo.ValidUntil <> oNode.MandatorInfo.ValidUntil Then
                    Return False
                ElseIf Me.MandatorInfo.Unit <> oNode.MandatorInfo.Unit Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' True only when the candidate sits exactly one level below this node and a direct child
        ''' is equal to it and passes StructureIsEqual. This keeps CreateStructure from adding the
        ''' same child twice.
        ''' </summary>
        Public Function ContainsNode(ByVal oComparison As clMandatorTreeNode) As Boolean
            If oComparison.MandatorInfo.Level - Me.MandatorInfo.Level <> 1 Then
                Return False
            End If

            For Each oEqualNodeCandidate As clMandatorTreeNode In Me.Nodes
                If oEqualNodeCandidate.Equals(oComparison) Then
                    If StructureIsEqual(oEqualNodeCandidate, oComparison) Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' The child lists must have the same count and are compared position by position. A
        ''' position passes when the two children are Equal; when they are not, it passes only if
        ''' their own child lists pass this same check.
        ''' </summary>
        Public Function StructureIsEqual(oEqualNodeCandidate As clMandatorTreeNode, oComparison As clMandatorTreeNode) As Boolean
            If oEqualNodeCandidate.Nodes.Count <> oComparison.Nodes.Count Then
                Return False
            End If

            For count As Integer = 0 To oComparison.Nodes.Count - 1 Step 1
                If Not CType(oComparison.Nodes(count), clMandatorTreeNode).Equals(CType(oEqualNodeCandidate.Nodes(count), clMandatorTreeNode)) Then
                    If Not StructureIsEqual(CType(oComparison.Nodes(count), clMandatorTreeNode), CType(oEqualNodeCandidate.Nodes(count), clMandatorTreeNode)) Then
                        Return False
                    End If
                End If
            Next

            Return True

        End Function

        ''' <summary>
        ''' Overridden only by the header node, so the painter and the double-click handler can tell
        ''' the header from data rows.
        ''' </summary>
        Public Overridable Function IsHeaderNode() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' XOR over the same eight values that Equals compares, so equal nodes give equal hash
        ''' codes.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me.MandatorInfo.Mandator.GetHashCode Xor
                    Me.MandatorInfo.ParentMandator.GetHashCode Xor
                    Me.MandatorInfo.Reason.GetHashCode Xor
                    Me.MandatorInfo.ShareType.GetHashCode Xor
                    Me.MandatorInfo.Level.GetHashCode Xor
                    Me.MandatorInfo.ValidFrom.GetHashCode Xor
                    Me.MandatorInfo.ValidUntil.GetHashCode Xor
                    Me.MandatorInfo.Unit.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' Top row with empty text, level 0 and an empty field list. The painter draws the column
    ''' labels for it.
    ''' </summary>
    Private Class clMandatorHeaderTreeNode
        Inherits clMandatorTreeNode

        Public Sub New()
            MyBase.New("", New clMandatorTree.clMandatorTreeInfo(New List(Of clRowData.clFieldData), 0))
            Me.ImageKey = ""
            Me.SelectedImageKey = ""
        End Sub

        Public Overrides Function IsHeaderNode() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Builds the forest from the flat node list. Nodes are sorted deepest first, so a parent is
    ''' processed only after its children already hold their own subtrees. With levels 2, 1 and 0,
    ''' the level-1 nodes receive clones of their level-2 children, and the level-0 node then
    ''' receives clones of those level-1 nodes including their grandchildren.
    ''' </summary>
    Private Sub CreateStructure(ByVal oNodes As List(Of clMandatorTreeNode), treStructure As clMandatorTreeView)
        Dim oTreeNodes() As clMandatorTreeNode = oNodes.OrderByDescending(Function(oNode) oNode.MandatorInfo.Level).ToArray()

        If oNodes.Count > 0 Then
            mnMaxLevel = oTreeNodes(0).MandatorInfo.Level
            mnMinLevel = oTreeNodes(oTreeNodes.Length - 1).MandatorInfo.Level

            ' Levels beyond plus or minus 10 raise an ArgumentException, which CalculateStructure
            ' shows as an error.
            If mnMaxLevel > 10 Then
                Throw New ArgumentException(_TF("Mandant {0} ist in zu tiefer Struktur!", oTreeNodes(0).MandatorInfo.Mandator))
            End If

            If mnMinLevel < -10 Then
                Throw New ArgumentException(_TF("Mandant {0} ist in zu tiefer Struktur!", oTreeNodes(oTreeNodes.Length - 1).MandatorInfo.Mandator))
            End If
        End If

        ' ok, now link it
        For i As Integer = 0 To oTreeNodes.Length - 1 Step 1
            For o As Integer = 0 To oTreeNodes.Length - 1 Step 1
                ' A node becomes a child when its parent is this Mandator, it is exactly one level
                ' deeper, it is not the same Mandator, and an equal child with the same subtree is
                ' not already present.
                If oTreeNodes(o).MandatorInfo.ParentMandator = oTreeNodes(i).MandatorInfo.Mandator AndAlso
                    oTreeNodes(o).MandatorInfo.Level - oTreeNodes(i).MandatorInfo.Level = 1 AndAlso
                    oTreeNodes(o).MandatorInfo.Mandator <> oTreeNodes(i).MandatorInfo.Mandator AndAlso
                    Not oTreeNodes(i).ContainsNode(oTreeNodes(o)) Then

                    oTreeNodes(i).Nodes.Add(CType(oTreeNodes(o).Clone(), clMandatorTreeNode))
                End If
            Next
        Next

        ' Second pass: collects every node that appears as a child of some node one level above
        ' it. Those nodes are not roots.
        Dim oMandatorTreeNodeList As New List(Of clMandatorTreeNode)

        For i As Integer = 0 To oTreeNodes.Length - 1 Step 1
            If Not oMandatorTreeNodeList.Contains(oTreeNodes(i)) Then
                For o As Integer = 0 To oTreeNodes.Length - 1 Step 1
                    If oTreeNodes(i).MandatorInfo.Level - oTreeNodes(o).MandatorInfo.Level = 1 Then
                        If Not oMandatorTreeNodeList.Contains(oTreeNodes(o)) Then
                            If oTreeNodes(o).ContainsNode(oTreeNodes(i)) Then
                                oMandatorTreeNodeList.Add(oTreeNodes(i))
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' add all mandator nodes with no parent to structure structure
        For i As Integer = 0 To oTreeNodes.Length - 1 Step 1
            ' Every node not collected above becomes a top-level row, after SetIndirectShare is
            ' called on its entry. Roots are added as the original objects, while children are
            ' clones.
            If Not oMandatorTreeNodeList.Contains(oTreeNodes(i)) Then
                oTreeNodes(i).MandatorInfo.SetIndirectShare()

                treStructure.Nodes.Add(oTreeNodes(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The slider value is also stored as the expansion depth, so a later rebuild keeps it.
    ''' BeginUpdate and EndUpdate keep the tree from redrawing for each node.
    ''' </summary>
    Private Sub trackLevels_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trackLevel.Scroll
        mnAutoExpand = trackLevel.Value

        treStructure.BeginUpdate()

        ShowHideNodes(treStructure.Nodes, trackLevel.Value)

        treStructure.EndUpdate()
    End Sub

    ''' <summary>
    ''' Expands every node whose TreeLevel is below the given level and recurses into it. All other
    ''' nodes are collapsed without recursion. With level 2, nodes at levels 0 and 1 are expanded,
    ''' so rows down to level 2 are visible, and negative levels are always expanded.
    ''' </summary>
    Public Sub ShowHideNodes(ByVal oNodes As TreeNodeCollection, ByVal level As Integer)
        For Each oNode As clMandatorTreeNode In oNodes
            If oNode.TreeLevel < level Then
                ' expand
                If Not oNode.IsExpanded Then oNode.Expand()
                ShowHideNodes(oNode.Nodes, level)
            Else
                ' hide
                If oNode.IsExpanded Then oNode.Collapse()
            End If
        Next oNode
    End Sub

    ''' <summary>
    ''' Double-clicking a data row selects that Mandator's record in the data explorer, using the
    ''' node text as the key. When the pane is hosted in a frmCustomForm, that form's explorer is
    ''' used instead.
    ''' </summary>
    Private Sub treStructure_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles treStructure.NodeMouseDoubleClick
        If Not CType(e.Node, clMandatorTreeNode).IsHeaderNode Then
            Dim rowIdentifier As New clRowIdentifier(CType(e.Node, clMandatorTreeNode).Text, xtbl.MO.Table.DefaultOwner, "H0")

            Try
                If TypeOf Me.DataPane.ParentForm Is frmCustomForm Then
                    CType(Me.DataPane.ParentForm, frmCustomForm).DataPane.DataExplorer.SelectItem(rowIdentifier)
                Else
                    Me.DataPane.DataExplorer.SelectItem(rowIdentifier)
                End If

            Catch exc As Exception
                ShowError(exc, _TF("Die Selektion des Datensatzes ""{0}"" hat nicht funktioniert.", rowIdentifier.Key))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Keeps the depth label in step with the slider, including changes made in code.
    ''' </summary>
    Private Sub trackLevel_ValueChanged(sender As Object, e As EventArgs) Handles trackLevel.ValueChanged
        lblShowLevel.Text = _TF("bis Ebene {0}", trackLevel.Value.ToString)
    End Sub

    ''' <summary>
    ''' Sets all four representations of the date control to today. The Text value is the short date
    ''' with the dots removed. Any date warning these assignments raise is cleared when
    ''' CalculateStructure resets valDate.
    ''' </summary>
    Private Sub SetDate()
        ucDate.Data = Date.Today.ToShortDateString
        ucDate.DateValue = Date.Today
        ucDate.Text = Date.Today.ToShortDateString.Replace(".", "").ToString
        ucDate.Value = Date.Today.ToShortDateString
    End Sub

    ''' <summary>
    ''' Runs only when FillBase is a valid identifier. User name, Mandator name and key are cut to
    ''' 20 characters plus an ellipsis, so a 25-character name shows its first 20 characters
    ''' followed by "...". An empty name is replaced by a placeholder.
    ''' </summary>
    Private Sub SetMetaValues()
        If IsValidIdentifier(FillBase) Then
            Dim strUserName As String = User.FullName
            txtUser.Text = If(strUserName.Length <= 20, strUserName, strUserName.Substring(0, 20) & "...")
            txtTimeStamp.Text = Date.Now.ToString

            Dim strName As String = Me.DataBlock.GetRow(FillBase).FieldData("H0801").ValueString
            txtName.Text = If(strName.Length <= 20, strName, strName.Substring(0, 20) & "...")

            If IsEmpty(strName) Then
                txtName.Text = _T("(ohne Bezeichnung)")
            End If

            txtMandator.Text = If(FillBase.Key.Length <= 20, FillBase.Key, FillBase.Key.Substring(0, 20) & "...")


            SortDate = Date.Now
        End If
    End Sub

    ''' <summary>
    ''' Draws the group box frame in the normal state or, while the form is disabled, in the
    ''' disabled state.
    ''' </summary>
    Private Sub DrawThemedGroupbox(ByVal graphics As Graphics, ByVal bNcPaint As Boolean, ctl As ucGroupBox)
        Dim nSelectedTextTab As VisualStyles.CheckBoxState? = Nothing
        Dim state As VisualStyles.GroupBoxState

        If Me.Enabled Then
            state = VisualStyles.GroupBoxState.Normal
        Else
            state = VisualStyles.GroupBoxState.Disabled
        End If

        clTheme.Current.DrawGroupBox(graphics, ctl, Me.ClientRectangle, state, nSelectedTextTab, False)
    End Sub

End Class
