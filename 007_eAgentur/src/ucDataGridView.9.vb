' Defines the column and cell types that the ucDataGridView grid uses: link, icon, check-box,
' number, tristate, button, combo box and numeric-trend columns. Most columns only set alignment,
' value type or sizing defaults in their constructors. Where a column needs its own rendering, it
' installs a nested cell class as its CellTemplate, which the grid clones for every row. Button
' cells keep a reference to their column and ask its per-row delegates at paint time which image
' to draw. Combo columns turn supported data sources into clKVPStub lists, and trend cells paint
' clPlanCell values in separate background and content passes.
Imports System.ComponentModel
Imports eAgentur.Net.BankTools.mdBankToolGlobal

Partial Public Class ucDataGridView
    Inherits DataGridView
    Implements ISupportInitialize

#Region "ColumnDefinitions"


    Partial Private Class clHyperlinkColumn
        Inherits DataGridViewLinkColumn
        Implements IHyperLinkColumn

        ''' <summary>
        ''' Backing store for OwnerDataPropertyName; it is only held here and never read by this
        ''' column itself.
        ''' </summary>
        Private _OwnerDataPropertyName As String

        ''' <summary>
        ''' Shadows re-exposes the base DataPropertyName so the IHyperLinkColumn member maps
        ''' straight onto the column's real binding; reads and writes go through to the base
        ''' property with no copy kept here.
        ''' </summary>
        Public Shadows Property DataPropertyName As String Implements IHyperLinkColumn.DataPropertyName
            Get
                Return MyBase.DataPropertyName
            End Get
            Set(value As String)
                MyBase.DataPropertyName = value
            End Set
        End Property

        Public Property OwnerDataPropertyName As String Implements IHyperLinkColumn.OwnerDataPropertyName
            Get
                Return _OwnerDataPropertyName
            End Get
            Set(value As String)
                _OwnerDataPropertyName = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the link look: underline only on hover, blue links, and header-click sorting
        ''' handled automatically by the grid.
        ''' </summary>
        Public Sub New()
            LinkBehavior = LinkBehavior.HoverUnderline
            SortMode = DataGridViewColumnSortMode.Automatic
            LinkColor = System.Drawing.Color.Blue
        End Sub

    End Class

    ''' <summary>
    ''' Icon variant of a hyperlink column: inherits the fixed sizing of clImageColumn and carries
    ''' the link metadata through auto-properties.
    ''' </summary>
    Private Class clHyperlinkIconColumn
        Inherits clImageColumn
        Implements IHyperLinkColumn

        Public Property TableID As String Implements IHyperLinkColumn.TableID
        Public Property LinkType As mdTools.enLinkType Implements IHyperLinkColumn.LinkType

        Public Shadows Property DataPropertyName As String Implements IHyperLinkColumn.DataPropertyName
            Get
                Return MyBase.DataPropertyName
            End Get
            Set(value As String)
                MyBase.DataPropertyName = value
            End Set
        End Property

        Public Property OwnerDataPropertyName As String Implements IHyperLinkColumn.OwnerDataPropertyName
    End Class

    ''' <summary>
    ''' Adds nothing to clTextColumn; it only gives date columns a distinct type.
    ''' </summary>
    Private Class clDateColumn
        Inherits clTextColumn

    End Class
    Private Class clImageColumn
        Inherits DataGridViewImageColumn

        Public Sub New()
            ' Turning auto-sizing off keeps image columns at their set width instead of resizing
            ' them to fit the image.
            AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End Sub

    End Class

    Private Class clCheckBoxColumn
        Inherits DataGridViewCheckBoxColumn

        Public Sub New()
            DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End Sub

        ''' <summary>
        ''' Starts from the base preferred width and lets an auto-filter header cell adjust it.
        ''' Columns with any other header cell get the base width unchanged.
        ''' </summary>
        Public Overrides Function GetPreferredWidth(autoSizeColumnMode As System.Windows.Forms.DataGridViewAutoSizeColumnMode, fixedHeight As Boolean) As Integer
            Dim _w = MyBase.GetPreferredWidth(autoSizeColumnMode, fixedHeight)
            If TypeOf HeaderCell Is ucAutoFilterColumnHeaderCell Then
                _w = DirectCast(HeaderCell, ucAutoFilterColumnHeaderCell).AdjustWidth(_w)
            End If
            Return _w
        End Function

    End Class

    Private Class clNumberColumn
        Inherits DataGridViewTextBoxColumn
        Public Sub New()
            ' Decimal value type makes the grid convert cell values to Decimal; the cell and
            ' header are both right-aligned so numbers line up.
            ValueType = GetType(Decimal)

            DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        End Sub
    End Class

    Private Class clTristateColumn
        Inherits DataGridViewTextBoxColumn
        ''' <summary>
        ''' Expects each value to be a clTristateString; CType on a non-Nothing value of another
        ''' type throws during painting.
        ''' </summary>
        Private Class clTristateCellTemplate
            Inherits DataGridViewTextBoxCell

            Public Sub New()
            End Sub

            Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)


                ' The colours set below change the cellStyle passed in for this paint call, and
                ' the tooltip is stored on the cell. A Nothing value leaves both as they were.
                Dim v = CType(value, clTristateString)
                If Not v Is Nothing Then
                    If v.IsError() Then
                        ToolTipText = String.Join(", ", v.mimevelErrors.Select(Function(e) e.getMessage()))
                        cellStyle.BackColor = Color.Orange
                        cellStyle.SelectionBackColor = Color.Orange
                    End If
                    ' For a calculated value, the tooltip is replaced by the error messages, if
                    ' any, followed by the _T marker text, and the text turns grey. A calculated
                    ' value with errors therefore gets an orange background plus grey text, with a
                    ' tooltip such as "msg1, msg2" followed by the marker.
                    If v.Calced Then
                        ToolTipText = IIf(v.IsError(), String.Join(", ", v.mimevelErrors.Select(Function(e) e.getMessage())), "") & _T(" (berechneter Wert)")
                        cellStyle.ForeColor = SystemColors.GrayText
                        cellStyle.SelectionForeColor = SystemColors.GrayText
                    End If
                End If
                MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)

            End Sub
        End Class

        Public Sub New()
            CellTemplate = New clTristateCellTemplate
        End Sub

    End Class

    ''' <summary>
    ''' Image column used as a button. Method and SwapMethod hold the row actions. Enabled (default
    ''' true for every row) and SwapEnabled (default false) are the per-row delegates the cells
    ''' consult while painting.
    ''' </summary>
    Public Class clButtonColumn
        Inherits DataGridViewImageColumn
        Public Method As System.Action(Of DataGridViewRow)
        Public SwapMethod As System.Action(Of DataGridViewRow)
        Public Enabled As System.Func(Of DataGridViewRow, Boolean) = Function(x As DataGridViewRow) True
        Public SwapEnabled As System.Func(Of DataGridViewRow, Boolean) = Function(x As DataGridViewRow) False
        Public FireOnDoubleClick As Boolean = True
        Public Property ImageGreyed As System.Drawing.Image
        Public Property SwapImage As Image

        ''' <summary>
        ''' Cell template bound to its owning column. Its Enabled and SwapEnabled fields record the
        ''' state decided during the last paint, so they reflect a row only after that row has been
        ''' painted.
        ''' </summary>
        Friend Class ImageCellDefault
            Inherits DataGridViewImageCell
            Private moOwner As clButtonColumn
            Public Enabled As Boolean = True
            Public SwapEnabled As Boolean = False
            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(oOwner As clButtonColumn)
                MyBase.New()
                moOwner = oOwner
            End Sub
            ''' <summary>
            ''' The base Clone does not carry the private owner over, so it is copied explicitly.
            ''' Without this, cloned cells would have no owner and would paint without an icon.
            ''' </summary>
            Public Overrides Function Clone() As Object
                Dim dataGridViewCell As ImageCellDefault =
                DirectCast(MyBase.Clone(), ImageCellDefault)
                dataGridViewCell.moOwner = moOwner
                Return dataGridViewCell
            End Function

            Public Overrides ReadOnly Property DefaultNewRowValue As Object

                Get
                    'This property overrides 
                    'DataGridViewImageCell.DefaultNewRowValue so that
                    'cells in a new row do not get an image by default.
                    Return Nothing
                End Get

            End Property

            Protected Overloads Overrides Sub Paint(ByVal graphics As Graphics,
                ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle,
                ByVal rowIndex As Integer, ByVal elementState As DataGridViewElementStates,
                ByVal value As Object, ByVal formattedValue As Object,
                ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle,
                ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle,
                ByVal paintParts As DataGridViewPaintParts)

                Try
                    ' The last row is the grid's new-row placeholder when AllowUserToAddRows is
                    ' on; it and any cell without an owner are painted with no value.
                    If (rowIndex = DataGridView.Rows.Count - 1 AndAlso DataGridView.AllowUserToAddRows) OrElse (moOwner Is Nothing) Then
                        ' For the moment, don't paint the icon for the new row (nor for a cell
                        ' without an owning column).
                        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState,
                            Nothing, Nothing, errorText, cellStyle, advancedBorderStyle, paintParts)
                    Else
                        Dim oRow As DataGridViewRow = moOwner.DataGridView.Rows(rowIndex)
                        Dim icon As System.Drawing.Image = moOwner.Image


                        ' If Enabled and SwapEnabled both return false, the greyed image is used
                        ' when one is set, and both flags are cleared. If Enabled returns false
                        ' but SwapEnabled returns true and a SwapImage exists, the swap image is
                        ' shown and SwapEnabled is set. Every other case, including a Nothing
                        ' Enabled delegate or a swap without SwapImage, shows the normal image and
                        ' sets Enabled.
                        If Not moOwner.Enabled Is Nothing AndAlso Not moOwner.Enabled.Invoke(oRow) AndAlso Not moOwner.SwapEnabled.Invoke(oRow) Then
                            If Not moOwner.ImageGreyed Is Nothing Then
                                icon = moOwner.ImageGreyed
                            End If
                            Enabled = False
                            SwapEnabled = False
                        ElseIf Not moOwner.Enabled Is Nothing AndAlso Not moOwner.Enabled.Invoke(oRow) AndAlso moOwner.SwapEnabled.Invoke(oRow) AndAlso Not moOwner.SwapImage Is Nothing Then
                            If Not moOwner.SwapImage Is Nothing Then
                                icon = moOwner.SwapImage
                            End If
                            SwapEnabled = True
                        Else
                            SwapEnabled = False
                            Enabled = True
                        End If

                        PaintBorder(graphics, clipBounds, cellBounds, cellStyle, advancedBorderStyle)

                        ' Centres the icon in the cell. A 40x22 cell with a 16x16 icon gives an
                        ' offset of (12,3), which is then shifted by the cell's location.
                        Dim rect As Rectangle
                        If Not icon Is Nothing Then
                            rect = New Rectangle(
                                    (cellBounds.Width - icon.Width) \ 2,
                                    (cellBounds.Height - icon.Height) \ 2,
                                    icon.Width, icon.Height)
                            rect.Offset(cellBounds.Location)
                        End If
                        If (paintParts And
                           DataGridViewPaintParts.Background Or
                           DataGridViewPaintParts.SelectionBackground) <> 0 Then

                            ' The fill uses the selection background colour while the cell is
                            ' selected, otherwise the normal background colour.
                            Using brush =
                                New SolidBrush(If((elementState And
                                                   DataGridViewElementStates.Selected) _
                                                  <> 0, cellStyle.SelectionBackColor,
                                                   cellStyle.BackColor))
                                Dim backgroundRect As Rectangle = cellBounds
                                ' BorderWidths returns left and top in X and Y, and Right and
                                ' Bottom equal left+right and top+bottom. With 1-pixel borders, a
                                ' 100x20 cell at (0,0) fills (1,1) with size 98x18.
                                Dim rWidth As Rectangle = MyBase.BorderWidths(advancedBorderStyle)
                                backgroundRect.Offset(rWidth.X, rWidth.Y)
                                backgroundRect.Width = backgroundRect.Width -
                                                        rWidth.Right
                                backgroundRect.Height = backgroundRect.Height -
                                     rWidth.Bottom
                                graphics.FillRectangle(brush, backgroundRect)
                            End Using
                        End If
                        If Not icon Is Nothing Then
                            ' The icon is drawn after the border and background so it stays on
                            ' top.
                            graphics.DrawImage(icon, rect.X, rect.Y,
                                         icon.Width, icon.Height)
                        End If
                    End If
                Catch e As Exception
                    ' Exceptions are logged and not rethrown, so one failing cell does not stop
                    ' the grid from painting; the cell may be left half drawn.
                    mdLogger.LogException("clButtonColumn.Paint", e)
                End Try
            End Sub

        End Class


        ''' <summary>
        ''' Stores the row action and makes the template point back at this column, so every cloned
        ''' cell can reach the delegates and images.
        ''' </summary>
        Public Sub New(lType As System.Action(Of DataGridViewRow))
            Method = lType
            CellTemplate = New ImageCellDefault(Me)
            AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End Sub

    End Class


    Public Class clComboBoxColumn
        Inherits DataGridViewComboBoxColumn
        Public DataType As Type
        Public UnselectEnabled As Boolean = False
        Private mDataSource As Object

        ''' <summary>
        ''' The getter returns the original source as assigned, not the converted list. Recognised
        ''' types are rebuilt into clKVPStub entries before binding, and any other value is passed
        ''' to the base unchanged, which drops the empty entry added for UnselectEnabled.
        ''' </summary>
        Public Overloads Property DataSource As Object
            Get
                Return mDataSource
            End Get
            Set
                mDataSource = Value
                Dim lValues As New List(Of clKVPStub)

                ' The leading stub with Nothing key and text gives the user an empty choice to
                ' clear the selection.
                If UnselectEnabled Then
                    lValues.Add(New clKVPStub(DataType, Nothing, Nothing))
                End If


                ' Dictionary is tested first, although it would also match the next branch and
                ' give the same result.
                If TypeOf Value Is Dictionary(Of String, String) Then
                    For Each oKVP As KeyValuePair(Of String, String) In CType(Value, Dictionary(Of String, String))
                        lValues.Add(New clKVPStub(DataType, oKVP.Key, oKVP.Value))
                    Next

                    ' als Items entgegen nehmen

                    Value = lValues
                ElseIf TypeOf Value Is IEnumerable(Of KeyValuePair(Of String, String)) Then
                    For Each iKVP As KeyValuePair(Of String, String) In CType(Value, IEnumerable(Of KeyValuePair(Of String, String)))
                        lValues.Add(New clKVPStub(DataType, iKVP.Key, iKVP.Value))
                    Next

                    ' als Items entgegen nehmen

                    Value = lValues

                ElseIf TypeOf Value Is IEnumerable(Of String) Then
                    ' A plain string list uses each string as both key and display text.
                    For Each iKVP As String In CType(Value, IEnumerable(Of String))
                        lValues.Add(New clKVPStub(DataType, iKVP, iKVP))
                    Next

                    ' als Items entgegen nehmen

                    Value = lValues

                ElseIf TypeOf Value Is IEnumerable(Of clRowData) Then
                    ' Row data binds its Key and uses its chained combo text as the display text.
                    For Each RowData In CType(Value, IEnumerable(Of clRowData))
                        lValues.Add(New clKVPStub(DataType, RowData.Key, RowData.ComboTextChained))
                    Next

                    ' als Items entgegen nehmen

                    Value = lValues
                ElseIf TypeOf Value Is List(Of clLookupList.clLookupEntry) Then
                    For Each LE In CType(Value, List(Of clLookupList.clLookupEntry))
                        lValues.Add(New clKVPStub(DataType, LE.Key, LE.Caption))
                    Next

                    ' als Items entgegen nehmen

                    Value = lValues

                End If

                ' The base receives either the stub list or the untouched original value.
                MyBase.DataSource = Value
            End Set
        End Property
        ''' <summary>
        ''' ValueMember and DisplayMember name the clKVPStub properties, so converted sources bind
        ''' directly. A source passed through unconverted binds by those same member names.
        ''' </summary>
        Public Sub New(t As Type)
            CellTemplate = New clComboBoxCellTemplate
            DataType = t
            DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
            ValueMember = "Key"
            DisplayMember = "ComboTextChained"
            DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
            MaxDropDownItems = 20

        End Sub

        Public Class clKVPStub

            Public Property Key As Object
                Get
                    Return _Key
                End Get
                Set(value As Object)
                    _Key = value
                End Set
            End Property


            Public Property ComboTextChained As String

            Private _Key As Object
            ''' <summary>
            ''' Coerces the key to the column's data type so stored cell values compare with item
            ''' keys. For example, an Integer column given the dictionary key "5" stores the result
            ''' of MakeInt("5").
            ''' </summary>
            Public Sub New(t As Type, oKey As Object, strText As String)
                If t Is GetType(Decimal) Then
                    Key = MakeDecimal(oKey)
                ElseIf t Is GetType(Integer) Then
                    Key = MakeInt(oKey)
                Else
                    Key = MakeText(oKey)
                End If

                ComboTextChained = strText
            End Sub
        End Class

        Public Class clComboBoxCellTemplate
            Inherits DataGridViewComboBoxCell


            Public Sub New()
            End Sub


            ''' <summary>
            ''' Suspends redrawing of the editing combo while the base fills items and selects the
            ''' value. Finally turns redrawing back on even if the base call throws.
            ''' </summary>
            Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
                Dim cbo As ComboBox = TryCast(DataGridView.EditingControl, ComboBox)
                Try
                    SetRedrawEnabled(cbo, False)
                    MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
                Finally
                    SetRedrawEnabled(cbo, True)
                End Try
            End Sub

        End Class
    End Class

    Private Class clNumericTrendColumn
        Inherits clNumberColumn

        ''' <summary>
        ''' Shared by every trend column and rebuilt from the main form's font each time a column is
        ''' constructed.
        ''' </summary>
        Private Shared FontIndicator As Font

        Public Sub New()
            CellTemplate = New clNumericTrendCell
            ' 160 pixels leaves room for the trend text, the limit light, the value and the icon
            ' strip on the right.
            MinimumWidth = 160
            FontIndicator = mdToolsPrivate.FontChangeSize(CType(MainForm, Form).Font, 6)
        End Sub

#Region "Column-Funktionen"

        ''' <summary>
        ''' Only forwards to the base; the attributes hide the property from the designer and from
        ''' designer serialization.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overrides Property CellTemplate() As DataGridViewCell
            Get
                Return MyBase.CellTemplate
            End Get
            Set(ByVal value As DataGridViewCell)
                MyBase.CellTemplate = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Each value is expected to be a clPlanCell; the cell paints status icons, a limit light,
        ''' the number and a trend marker around it.
        ''' </summary>
        Private Class clNumericTrendCell
            Inherits DataGridViewTextBoxCell

            Public Sub New()
            End Sub

            Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
                ' A Nothing value paints nothing at all, not even the background.
                If value IsNot Nothing Then
                    ' First pass: background, border and selection only, with a Nothing value so
                    ' no text is drawn yet.
                    MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, Nothing, formattedValue, errorText, cellStyle, advancedBorderStyle,
                                 paintParts And (DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.SelectionBackground))

                    Dim oPlanCell = CType(value, clPlanCell)
                    ' The icon strip sits 10 pixels left of the right edge. A 10x10 status icon
                    ' goes at the top (locked before verified before calculated), the multi-row
                    ' mark at y+8 and the comment/file mark at y+14, both 8x8.
                    Dim ptIcon As New Point(cellBounds.Right - 10, cellBounds.Top)

                    If oPlanCell.ShowTrendAndIcons Then
                        If oPlanCell.Locked.GetValueOrDefault() Then
                            graphics.DrawImage(New Bitmap(IconStore.GetImage("lock_locked", 16, clIconStore.enIconState.NormalIcon), New Size(10, 10)), ptIcon.X, ptIcon.Y)
                        ElseIf oPlanCell.Verified.GetValueOrDefault() Then
                            graphics.DrawImage(New Bitmap(IconStore.GetImage("ok_black", 16, clIconStore.enIconState.NormalIcon), New Size(10, 10)), ptIcon.X, ptIcon.Y)
                        ElseIf oPlanCell.Calculated Then
                            graphics.DrawImage(New Bitmap(IconStore.GetImage("storage", 16, clIconStore.enIconState.NormalIcon), New Size(10, 10)), ptIcon.X, ptIcon.Y)
                        End If
                        If oPlanCell.Multirows Then
                            graphics.DrawImage(New Bitmap(IconStore.GetImage("filter_lines", 16, clIconStore.enIconState.NormalIcon), New Size(8, 8)), ptIcon.X + 1, ptIcon.Y + 8)
                        End If
                        If oPlanCell.HasComment OrElse oPlanCell.HasFile Then
                            graphics.DrawImage(New Bitmap(IconStore.GetImage("mail_unread", 16, clIconStore.enIconState.NormalIcon), New Size(8, 8)), ptIcon.X + 1, ptIcon.Y + 14)
                        End If
                    End If

                    ' The 12x12 limit light is drawn at (4,7) from the cell's corner only when a
                    ' value exists; rankings other than the three handled draw nothing.
                    If oPlanCell.ShowLimitLight AndAlso oPlanCell.HasLimit Then
                        If oPlanCell.Value.HasValue Then
                            Select Case oPlanCell.Limit
                                Case clThreshold.enLimitRanking.enOK
                                    graphics.DrawImage(mimevel.res.Icons.risikoklasse1_12, cellBounds.X + 4, cellBounds.Y + 7, New Rectangle(0, 0, 12, 12), GraphicsUnit.Pixel)
                                Case clThreshold.enLimitRanking.enCritical
                                    graphics.DrawImage(mimevel.res.Icons.risikoklasse4_12, cellBounds.X + 4, cellBounds.Y + 7, New Rectangle(0, 0, 12, 12), GraphicsUnit.Pixel)
                                Case clThreshold.enLimitRanking.enExceeded
                                    graphics.DrawImage(mimevel.res.Icons.risikoklasse5_12, cellBounds.X + 4, cellBounds.Y + 7, New Rectangle(0, 0, 12, 12), GraphicsUnit.Pixel)
                            End Select
                        End If
                    End If

                    ' Error wins over Dirty. Otherwise the inherited fore colour is set
                    ' explicitly, so each paint sets the colour for its own state.
                    If oPlanCell.Error Then
                        cellStyle.ForeColor = Color.OrangeRed
                    ElseIf oPlanCell.Dirty Then
                        cellStyle.ForeColor = Color.DarkOrange
                    Else
                        cellStyle.ForeColor = InheritedStyle.ForeColor
                    End If

                    ' Second pass: content only, drawn into a rectangle moved down 3 and narrowed
                    ' by 12 so the text clears the trend line and the icon strip. A 160x24 cell at
                    ' (0,0) draws text in (0,3) with size 148x21.
                    MyBase.Paint(graphics, clipBounds, New Rectangle(cellBounds.X, cellBounds.Y + 3, cellBounds.Width - 12, cellBounds.Height - 3), rowIndex, cellState, oPlanCell.Value, formattedValue, errorText, cellStyle, advancedBorderStyle,
                                 paintParts And Not (DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.SelectionBackground))

                    If oPlanCell.ShowTrendAndIcons Then
                        ' The trend text is drawn last, top-left, in the small shared font with
                        ' the brush chosen by the plan cell.
                        graphics.DrawString(oPlanCell.Trend, FontIndicator, oPlanCell.TrendBrush(), New Point(cellBounds.X + 3, cellBounds.Y))
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Precision comes from PlanPart.Precision, or 2 when that is Nothing. With precision
            ''' 2, the value 1234.5 shows as "1234.50" in edit mode ("F", no grouping) and as
            ''' "1,234.50" otherwise ("N", culture grouping). A missing value shows as an empty
            ''' string.
            ''' </summary>
            Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, valueTypeConverter As TypeConverter, formattedValueTypeConverter As TypeConverter, context As DataGridViewDataErrorContexts) As Object
                If value Is Nothing Then
                    Return Nothing
                End If

                Dim oPlanCell = CType(value, clPlanCell)
                If Not oPlanCell.Value.HasValue Then
                    Return ""
                ElseIf IsInEditMode Then
                    Return oPlanCell.Value.Value.ToString("F" & mdTools.Coalesce(Of Integer?)(oPlanCell.PlanPart.Precision, 2).ToString())
                Else
                    Return oPlanCell.Value.Value.ToString("N" & mdTools.Coalesce(Of Integer?)(oPlanCell.PlanPart.Precision, 2).ToString())
                End If
            End Function

            Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As TypeConverter, valueTypeConverter As TypeConverter) As Object
                ' Writes the parsed number into the existing clPlanCell and returns that same
                ' object, so the cell value stays a clPlanCell rather than becoming a bare
                ' decimal.
                CType(Value, clPlanCell).Value = MakeDecimalNullable(formattedValue, Nothing, 10)
                Return Value
            End Function
        End Class

    End Class

#End Region

End Class
