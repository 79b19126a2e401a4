' Lets callers bind raw tables and lists while the base grid is actually bound to a BindingSource
' wrapper, and describes the grid's columns from several sources. Setting DataSource moves the
' work to the UI thread and calls SetDataSource. SetDataSource picks a wrapping for each kind of
' source, hooks FilterChanged, may generate columns, and then refreshes the header drop-downs and
' the row counter. The GetColumnStyle overloads and GetColumnStyleForAction build column
' descriptions from property attributes, a DataColumn with the field map, or XML element
' attributes. Filter pushes one filter string to the header cells and the search boxes, and from
' there to the underlying BindingSource.
Imports System.ComponentModel
Imports System.Reflection

Partial Public Class ucDataGridView
    Inherits DataGridView
    Implements System.ComponentModel.ISupportInitialize

#Region "Fixers"
    ''' <summary>
    ''' Has an event-handler signature so it can be wired to a menu or button. The empty string goes
    ''' through the Filter setter, which clears every auto-filter header cell and any text in the
    ''' two search boxes.
    ''' </summary>
    Protected Sub ClearAllFilters(Sender As Object, e As EventArgs)
        Me.Filter = ""
    End Sub
    ''' <summary>
    ''' Returns what the base grid is really bound to, usually the BindingSource wrapper that
    ''' SetDataSource created. DataSource hides that wrapper.
    ''' </summary>
    Public ReadOnly Property RealDataSource As Object
        Get
            Return MyBase.DataSource
        End Get
    End Property
    ''' <summary>
    ''' Uses Shadows, not Overrides, so code that holds the grid as a plain DataGridView reads and
    ''' writes the base property and skips this wrapping.
    ''' </summary>
    Public Shadows Property DataSource As Object
        Get
            ' Unwraps the BindingSource so callers get back the table or list they assigned. If
            ' the caller assigned a BindingSource itself, the getter returns that source's inner
            ' DataSource, not the BindingSource.
            If TypeOf MyBase.DataSource Is BindingSource Then
                Return CType(MyBase.DataSource, BindingSource).DataSource
            End If
            Return MyBase.DataSource

        End Get
        Set(value As Object)
            ' Binding must happen on the UI thread. Invoke blocks until SetDataSource finishes, so
            ' the event below is raised only after the binding is in place.
            If Me.InvokeRequired Then
                Me.Invoke(Sub() Me.SetDataSource(value))
            Else
                Me.SetDataSource(value)
            End If
            ' Raised on the calling thread, even when the binding itself was marshalled to the UI
            ' thread.
            RaiseEvent AfterDataSourceSet(Me)

        End Set
    End Property




    ''' <summary>
    ''' The order of the type checks matters. DataTables flagged through extended properties come
    ''' first, then other DataTables, then an existing BindingSource (passed through unchanged),
    ''' then IBindingList, then anything else (bound directly). Passing useNewAutoGenerateColumns as
    ''' False skips both AutoGenColumns and the numeric-column formatting pass.
    ''' </summary>
    Public Sub SetDataSource(value As Object, Optional useNewAutoGenerateColumns As Boolean = True)
        Try
            ' Paired with EndUpdate(False) in the Finally block, so updating resumes even if
            ' binding throws.
            Me.BeginUpdate()
            Me.ClearSelection()
            ' The "QueryAnalyzer" or "UseCellFormatting" key in the table's ExtendedProperties
            ' selects the path that formats columns from each DataColumn's own extended
            ' properties.
            If TypeOf (value) Is DataTable AndAlso (CType(value, DataTable).ExtendedProperties.ContainsKey("QueryAnalyzer") OrElse CType(value, DataTable).ExtendedProperties.ContainsKey("UseCellFormatting")) Then
                Dim sozialdaten As DataTable = CType(value, DataTable)
                ' Loads the column configuration if needed. When a configuration exists, existing
                ' columns are cleared and rebuilt by AutoGenColumns instead of being left to the
                ' base grid.
                CheckColumnConfiguration()
                If ColumnConfiguration IsNot Nothing Then
                    Me.Columns.Clear()
                    Dim bs = New BindingSourceNoInitException(value, Nothing)
                    MyBase.DataSource = bs
                    AddHandler bs.FilterChanged, AddressOf Me.BindingSourceOnFilterChanged
                    Me.AutoGenColumns(value)
                Else
                    Dim BindingSource = New BindingSourceNoInitException(value, Nothing)
                    AddHandler BindingSource.FilterChanged, AddressOf Me.BindingSourceOnFilterChanged
                    MyBase.DataSource = BindingSource
                End If

                ' Runs after binding so it sees the final columns. Decimal columns are retyped as
                ' Double. Both Decimal and Double columns get DefaultNumberFormat and right
                ' alignment, then any per-column overrides.
                If Me.AutoGenerateColumns AndAlso useNewAutoGenerateColumns Then
                    For Each oCol As DataGridViewColumn In Me.Columns
                        If oCol.ValueType Is GetType(Decimal) OrElse oCol.ValueType Is GetType(Double) Then
                            oCol.ValueType = GetType(Double)
                            oCol.DefaultCellStyle.Format = Me.DefaultNumberFormat
                            oCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            ' TextAlign and ColumnWidth are read only when the DataColumn also
                            ' carries an OutputFormat key. An empty OutputFormat keeps
                            ' DefaultNumberFormat but still lets the alignment and width apply.
                            If oCol.IsDataBound AndAlso sozialdaten.Columns(oCol.DataPropertyName) IsNot Nothing AndAlso sozialdaten.Columns(oCol.DataPropertyName).ExtendedProperties.ContainsKey("OutputFormat") Then
                                Dim format As String = sozialdaten.Columns(oCol.DataPropertyName).ExtendedProperties("OutputFormat").ToString
                                If Not String.IsNullOrEmpty(format) Then
                                    oCol.DefaultCellStyle.Format = format
                                End If
                                Dim align As DataGridViewContentAlignment
                                Dim strAlign = mdTypes.MakeText(sozialdaten.Columns(oCol.DataPropertyName).ExtendedProperties("TextAlign"))
                                If Not String.IsNullOrEmpty(strAlign) Then
                                    ' The text must name a DataGridViewContentAlignment member,
                                    ' e.g. "MiddleCenter". Unparsable text leaves the MiddleRight
                                    ' alignment set above.
                                    If [Enum].TryParse(strAlign, align) Then
                                        oCol.DefaultCellStyle.Alignment = align
                                    End If

                                End If
                                Dim Width = mdTypes.MakeInt(sozialdaten.Columns(oCol.DataPropertyName).ExtendedProperties("ColumnWidth"))
                                ' Only a positive width is applied; otherwise the column keeps its
                                ' current width.
                                If Width > 0 Then
                                    oCol.Width = Width
                                End If
                            End If
                            ' The header gets the final cell format, whether the default or the
                            ' OutputFormat override.
                            oCol.HeaderCell.Style.Format = oCol.DefaultCellStyle.Format
                        End If
                    Next
                End If
            ElseIf TypeOf (value) Is DataTable Then
                ' Switching the base AutoGenerateColumns off before binding stops the base grid
                ' from creating columns itself. AutoGenColumns below then builds them, but only
                ' when the grid has no columns yet, so predefined columns are kept.
                Dim t As Boolean = Me.AutoGenerateColumns AndAlso useNewAutoGenerateColumns
                If t Then
                    MyBase.AutoGenerateColumns = False
                End If
                ' The flag is read with a default of True. clExtendedDataTable instances then get
                ' their own BindingSource subtype; every other table uses
                ' BindingSourceNoInitException.
                If mdTools.IsDebugFlagTrue("FEATURE_34572", True) AndAlso TypeOf (value) Is clExtendedDataTable Then
                    Dim BindingSource = New clExtendedDataTableBindingSource(CType(value, DataTable), Nothing)
                    MyBase.DataSource = BindingSource
                    AddHandler BindingSource.FilterChanged, AddressOf Me.BindingSourceOnFilterChanged
                Else
                    Dim bs = New BindingSourceNoInitException(value, Nothing)
                    MyBase.DataSource = bs
                    AddHandler bs.FilterChanged, AddressOf Me.BindingSourceOnFilterChanged
                End If

                If t AndAlso Me.ColumnCount = 0 Then
                    AutoGenColumns(value)
                End If
            ElseIf TypeOf (value) Is BindingSource Then
                ' A caller-supplied BindingSource is bound as is. No FilterChanged handler is
                ' attached, and no columns are generated here.
                MyBase.DataSource = value
            ElseIf TypeOf (value) Is IBindingList Then
                ' Master-detail row lists load the column configuration before any columns are
                ' generated.
                If value.[GetType]() Is GetType(ucMultiRowControl.clMasterDetailRowList) Then
                    CheckColumnConfiguration()
                End If

                ' AutoGenColumns is used only when GetGenericType recognises the list as one of
                ' the two list-view types. For any other list the base AutoGenerateColumns setting
                ' is left untouched.
                Dim t As Boolean = Me.AutoGenerateColumns AndAlso Not Me.GetGenericType(value) Is Nothing AndAlso useNewAutoGenerateColumns
                If t Then
                    MyBase.AutoGenerateColumns = False
                End If

                Dim BindingSource = New BindingSourceNoInitException(value, Nothing)
                MyBase.DataSource = BindingSource
                AddHandler BindingSource.FilterChanged, AddressOf Me.BindingSourceOnFilterChanged
                If t AndAlso Me.ColumnCount = 0 Then
                    AutoGenColumns(value)
                End If

                Dim iList = DirectCast(value, IBindingList)
                ' The ListChanged handler is attached only for clBindingListView lists whose
                ' element type implements both INotifyPropertyChanged and ICheckableRow.
                If iList.[GetType]().IsGenericType AndAlso iList.[GetType]().GetGenericTypeDefinition() = GetType(clBindingListView(Of )) Then
                    Dim TheFamily As Type()
                    TheFamily = iList.GetType.GetGenericArguments
                    If TheFamily.Length > 0 Then
                        Dim baseClass = TheFamily(0)
                        If baseClass.GetInterfaces.Contains(GetType(INotifyPropertyChanged)) AndAlso baseClass.GetInterfaces.Contains(GetType(mdColumnStyle.ICheckableRow)) Then
                            AddHandler iList.ListChanged, AddressOf DataSource_ListChanged
                        End If
                    End If
                End If
            Else
                ' Any other source is bound directly. When columns exist, the top-left header cell
                ' is set to "0".
                MyBase.DataSource = value
                If Me.Columns.Count > 0 Then
                    Me.TopLeftHeaderCell.Value = "0"
                End If
            End If
            ' Once any non-null source has been set, Initialized stays True; assigning Nothing
            ' later does not reset it.
            Initialized = Initialized OrElse value IsNot Nothing
        Finally
            Me.EndUpdate(False)

            ' Runs in Finally, so the header drop-downs and the row counter are refreshed even
            ' when binding fails.
            Me.ResetDropDownOnAllColumnHeaders()
            Me.UpdateRowsCounter()
        End Try
    End Sub

    ''' <summary>
    ''' Loads ColumnConfiguration at most once. It needs both ColumnConfig and ColumnsName to be
    ''' non-empty and no configuration loaded yet, so changing ColumnConfig later has no effect
    ''' while a configuration is held. When SessionInfo is Nothing, the null-conditional passes
    ''' Nothing as the data block.
    ''' </summary>
    Private Sub CheckColumnConfiguration()
        If mdTools.IsNotEmpty(Me.ColumnConfig) AndAlso mdTools.IsNotEmpty(Me.ColumnsName) AndAlso Me.ColumnConfiguration Is Nothing Then
            Dim oCfg = New clFormConfig(mdGlobals.SessionInfo?.DataBlock, Me.ColumnConfig)
            Me.ColumnConfiguration = oCfg.GetConfig(Me.ColumnsName)
        End If
    End Sub

    ''' <summary>
    ''' Returns the element type for the two list-view generics. It checks the object's own type
    ''' and, for a non-generic type, only its direct base type. E.g. clBindingListView(Of T) gives
    ''' T, and a class deriving directly from it also gives T, but a grandchild class gives Nothing.
    ''' </summary>
    Private Function GetGenericType(o As Object) As Type
        If o.[GetType]().IsGenericType Then
            ' Comparing generic type definitions ignores the closed arguments (Object,
            ' clRowObjectsBase); they are used only to reach the open generic type.
            If o.[GetType]().GetGenericTypeDefinition() Is GetType(clBindingListView(Of Object)).GetGenericTypeDefinition() Then
                Return o.[GetType]().GetGenericArguments()(0)

            ElseIf o.[GetType]().GetGenericTypeDefinition() Is GetType(clBindingListViewForRowObjects(Of clRowObjectsBase)).GetGenericTypeDefinition() Then
                Return o.[GetType]().GetGenericArguments()(0)

            End If
        Else
            If o.[GetType]().BaseType.IsGenericType Then
                If o.[GetType]().BaseType.GetGenericTypeDefinition() Is GetType(clBindingListView(Of Object)).GetGenericTypeDefinition() Then
                    Return o.[GetType]().BaseType.GetGenericArguments()(0)

                ElseIf o.[GetType]().BaseType.GetGenericTypeDefinition() Is GetType(clBindingListViewForRowObjects(Of clRowObjectsBase)).GetGenericTypeDefinition() Then
                    Return o.[GetType]().BaseType.GetGenericArguments()(0)

                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts from defaults: width -1, position Integer.MaxValue, and AutoStyle True until a
    ''' ColumnStyleAttribute is seen. The field ID first comes from a lookup by property name; a
    ''' FieldID attribute replaces it.
    ''' </summary>
    Private Function GetColumnStyle(oProp As PropertyInfo) As mdColumnStyle.ColumnStyleAttribute
        Dim sFormat As String = ""
        Dim sFriendlyName As String = ""
        Dim sAdditionalParameters As String = ""
        Dim sColumnName As String = oProp.Name
        Dim iWidth = -1
        Dim iForzePosition = Integer.MaxValue
        Dim bAutoStyle = True
        Dim bEnableCellOnClick As Boolean = False
        Dim sFieldID As String = mdGlobals.FieldMap.FieldLookup(sColumnName)?.FieldID
        Dim bHyperlink As Boolean = False
        ' Passing False to GetCustomAttributes skips attributes declared on overridden base
        ' members.
        For Each oAttribute As Attribute In oProp.GetCustomAttributes(False)
            If TypeOf (oAttribute) Is mdColumnStyle.ColumnStyleAttribute Then
                If mdTools.IsNotEmpty(CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).Format) Then sFormat = CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).Format
                If mdTools.IsNotEmpty(CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).FriendlyName) Then sFriendlyName = CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).FriendlyName
                ' These flags can only be switched on; a later attribute with False does not clear
                ' them.
                If CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).EnableCellOnClick Then bEnableCellOnClick = CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).EnableCellOnClick
                If CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).Hyperlink Then bHyperlink = CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).Hyperlink
                sAdditionalParameters = mdTools.Coalesce(Of String)(sAdditionalParameters, CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).AdditionalParameters)
                ' Width and Position are copied unconditionally, so the last ColumnStyleAttribute
                ' in enumeration order wins. It also replaces a zero width set by NoColumn earlier
                ' in the loop.
                iWidth = CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).Width
                iForzePosition = CType(oAttribute, mdColumnStyle.ColumnStyleAttribute).Position
                bAutoStyle = False
            ElseIf TypeOf (oAttribute) Is mdColumnStyle.NoColumn Then
                iWidth = 0
            ElseIf TypeOf (oAttribute) Is FieldID Then
                Dim oField = mdGlobals.FieldMap.Item(CType(oAttribute, FieldID).GetID)
                ' Field map values fill Format and FriendlyName only while they are still empty,
                ' so non-empty ColumnStyleAttribute values win whatever the attribute order.
                If String.IsNullOrEmpty(sFormat) AndAlso mdTools.IsNotEmpty(oField.FieldFormat) Then sFormat = oField.FieldFormat
                If String.IsNullOrEmpty(sFriendlyName) AndAlso mdTools.IsNotEmpty(oField.FriendlyHeader) Then sFriendlyName = oField.FriendlyHeader
                sFieldID = oField.FieldID
            End If
        Next
        ' Falls back to the property name, so the result always has a non-empty header text.
        If String.IsNullOrEmpty(sFriendlyName) Then

            sFriendlyName = oProp.Name
        End If


        Return New mdColumnStyle.ColumnStyleAttribute() With {.FriendlyName = sFriendlyName,
            .ColumnName = sColumnName,
            .Format = sFormat,
            .Width = iWidth,
            .Position = iForzePosition,
            .AdditionalParameters = sAdditionalParameters,
            .Base = oProp,
            .DataType = oProp.PropertyType,
            .PropertyName = oProp.Name,
            .CanWrite = oProp.CanWrite,
            .FieldID = sFieldID,
            .AutoStyle = bAutoStyle,
            .EnableCellOnClick = bEnableCellOnClick,
            .Hyperlink = bHyperlink
        }
    End Function

    ''' <summary>
    ''' Formats come from the field map entry matched by the column's real name. Decimal columns
    ''' without an entry get DefaultNumberFormat; Double columns get no format here. Width stays -1,
    ''' and Position and the flags keep the defaults of ColumnStyleAttribute.
    ''' </summary>
    Private Function GetColumnStyle(oDataCol As DataColumn) As mdColumnStyle.ColumnStyleAttribute
        Dim sFormat As String = ""
        Dim sFriendlyName As String = ""
        Dim iWidth = -1
        Dim sAdditionalParameters As String = Nothing
        If oDataCol.ExtendedProperties.ContainsKey("AdditionalParameters") Then
            ' DirectCast needs the stored value to be a String or Nothing; any other type throws
            ' InvalidCastException.
            sAdditionalParameters = DirectCast(oDataCol.ExtendedProperties("AdditionalParameters"), String)
        End If
        Dim oFieldmapEntry = mdGlobals.FieldMap.FieldbyRealName(oDataCol.ColumnName)
        If oFieldmapEntry IsNot Nothing Then
            If String.IsNullOrEmpty(sFormat) AndAlso mdTools.IsNotEmpty(oFieldmapEntry.FieldFormat) Then sFormat = oFieldmapEntry.FieldFormat
            If mdTools.IsNotEmpty(oFieldmapEntry.FriendlyHeader) Then sFriendlyName = oFieldmapEntry.FriendlyHeader
        ElseIf oDataCol.DataType Is GetType(Decimal) Then
            sFormat = Me.DefaultNumberFormat
        End If
        If String.IsNullOrEmpty(sFriendlyName) Then sFriendlyName = oDataCol.ColumnName
        Dim r = New mdColumnStyle.ColumnStyleAttribute()
        r.FriendlyName = sFriendlyName
        r.Format = sFormat
        r.Width = iWidth
        r.Base = oDataCol
        r.DataType = oDataCol.DataType
        r.PropertyName = oDataCol.ColumnName
        r.FieldID = oFieldmapEntry?.FieldID
        r.AdditionalParameters = sAdditionalParameters
        Return r
    End Function

    ''' <summary>
    ''' Overlays element attributes on an existing style and changes that same instance. Passing
    ''' Nothing as the style returns Nothing. Width, DropDownWidth and the flags go through MakeInt
    ''' and MakeBool.
    ''' </summary>
    Private Function GetColumnStyle(t As XElement, Optional oColStyle As mdColumnStyle.ColumnStyleAttribute = Nothing) As mdColumnStyle.ColumnStyleAttribute
        If oColStyle Is Nothing Then Return Nothing
        ' An element without attributes returns the style untouched, including a zero width.
        If Not t.Attributes.Any Then Return oColStyle
        If oColStyle Is Nothing Then
            oColStyle = New mdColumnStyle.ColumnStyleAttribute()
        ElseIf oColStyle.Width = 0 Then
            oColStyle.Width = -1
        End If
        If t.Attribute("Name") IsNot Nothing Then oColStyle.ColumnName = t.Attribute("Name").Value
        If t.Attribute("Format") IsNot Nothing Then oColStyle.Format = t.Attribute("Format").Value
        If t.Attribute("SwapImage") IsNot Nothing Then oColStyle.SwapImage = t.Attribute("SwapImage").Value
        If t.Attribute("FriendlyName") IsNot Nothing Then oColStyle.FriendlyName = t.Attribute("FriendlyName").Value
        If t.Attribute("Width") IsNot Nothing Then oColStyle.Width = mdTypes.MakeInt(t.Attribute("Width").Value)
        If t.Attribute("DropDownWidth") IsNot Nothing Then oColStyle.DropDownWidth = mdTypes.MakeInt(t.Attribute("DropDownWidth").Value)
        If t.Attribute("Parameters") IsNot Nothing Then oColStyle.AdditionalParameters = t.Attribute("Parameters").Value
        If t.Attribute("CanWrite") IsNot Nothing Then oColStyle.CanWrite = mdTypes.MakeBool(t.Attribute("CanWrite").Value)
        If t.Attribute("HyperLink") IsNot Nothing Then oColStyle.Hyperlink = mdTypes.MakeBool(t.Attribute("HyperLink").Value)
        If t.Attribute("EnableCellOnClick") IsNot Nothing Then oColStyle.EnableCellOnClick = mdTypes.MakeBool(t.Attribute("EnableCellOnClick").Value)
        If t.Attribute("Action") IsNot Nothing Then oColStyle.Action = mdTypes.MakeBool(t.Attribute("Action").Value)
        If t.Attribute("Frozen") IsNot Nothing Then oColStyle.Frozen = mdTypes.MakeBool(t.Attribute("Frozen").Value)
        If t.Attribute("FieldID") IsNot Nothing Then oColStyle.FieldID = t.Attribute("FieldID").Value
        ' Applied after "Parameters", so "AdditionalParameters" wins when an element carries both.
        If t.Attribute("AdditionalParameters") IsNot Nothing Then oColStyle.AdditionalParameters = t.Attribute("AdditionalParameters").Value
        Return oColStyle
    End Function

    ''' <summary>
    ''' Builds a fresh style from the element alone, with no property or DataColumn behind it.
    ''' Unlike the overlay, it also reads FireOnDoubleClick; anything not given keeps the
    ''' ColumnStyleAttribute defaults.
    ''' </summary>
    Private Function GetColumnStyleForAction(t As XElement) As mdColumnStyle.ColumnStyleAttribute
        Dim result = New mdColumnStyle.ColumnStyleAttribute()
        If t.Attribute("Name") IsNot Nothing Then result.ColumnName = t.Attribute("Name").Value
        If t.Attribute("Format") IsNot Nothing Then result.Format = t.Attribute("Format").Value
        If t.Attribute("SwapImage") IsNot Nothing Then result.SwapImage = t.Attribute("SwapImage").Value
        If t.Attribute("FriendlyName") IsNot Nothing Then result.FriendlyName = t.Attribute("FriendlyName").Value
        If t.Attribute("Width") IsNot Nothing Then result.Width = mdTypes.MakeInt(t.Attribute("Width").Value)
        If t.Attribute("DropDownWidth") IsNot Nothing Then result.DropDownWidth = mdTypes.MakeInt(t.Attribute("DropDownWidth").Value)
        If t.Attribute("Parameters") IsNot Nothing Then result.AdditionalParameters = t.Attribute("Parameters").Value
        If t.Attribute("CanWrite") IsNot Nothing Then result.CanWrite = mdTypes.MakeBool(t.Attribute("CanWrite").Value)
        If t.Attribute("HyperLink") IsNot Nothing Then result.Hyperlink = mdTypes.MakeBool(t.Attribute("HyperLink").Value)
        If t.Attribute("EnableCellOnClick") IsNot Nothing Then result.EnableCellOnClick = mdTypes.MakeBool(t.Attribute("EnableCellOnClick").Value)
        If t.Attribute("FireOnDoubleClick") IsNot Nothing Then result.FireOnDoubleClick = mdTypes.MakeBool(t.Attribute("FireOnDoubleClick").Value)
        If t.Attribute("Action") IsNot Nothing Then result.Action = mdTypes.MakeBool(t.Attribute("Action").Value)
        If t.Attribute("Frozen") IsNot Nothing Then result.Frozen = mdTypes.MakeBool(t.Attribute("Frozen").Value)
        If t.Attribute("FieldID") IsNot Nothing Then result.FieldID = t.Attribute("FieldID").Value
        If t.Attribute("AdditionalParameters") IsNot Nothing Then result.AdditionalParameters = t.Attribute("AdditionalParameters").Value
        Return result
    End Function

#End Region


#Region "SearchControls"

    ''' <summary>
    ''' Kept out of designer serialization, so a filter set at design time is not written into form
    ''' code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Filter As String
        Set(value As String)
            For Each ocol As DataGridViewColumn In Me.Columns
                If TypeOf (ocol.HeaderCell) Is ucAutoFilterColumnHeaderCell Then
                    ' An empty value clears every auto-filter header cell. A non-empty value
                    ' reaches only cells whose DataPropertyName occurs as a substring of the
                    ' filter text, e.g. "City = 'A'" reaches the City column. The other header
                    ' cells keep their earlier filter.
                    If Not mdTools.IsNotEmpty(value) OrElse value.Contains(ocol.DataPropertyName) Then
                        DirectCast(ocol.HeaderCell, ucAutoFilterColumnHeaderCell).Filter = value
                        Me.InvalidateCell(CType(ocol.HeaderCell, DataGridViewCell))
                    End If
                End If
            Next


            ' Any text in either search box is cleared whenever a filter is assigned, including
            ' the empty filter from ClearAllFilters.
            If mctlSearchUcTextBoxWithClearAndTimeoutControl IsNot Nothing Then
                If mdTools.IsNotEmpty(mctlSearchUcTextBoxWithClearAndTimeoutControl.Text) Then
                    mctlSearchUcTextBoxWithClearAndTimeoutControl.ResetText()
                End If
            End If
            If mctlSearchTextBoxControl IsNot Nothing Then
                If mdTools.IsNotEmpty(mctlSearchTextBoxControl.Text) Then
                    mctlSearchTextBoxControl.ResetText()
                End If
            End If
            ' Rows are filtered only when the base grid is bound to a BindingSource. Otherwise
            ' only the header cells change, and the getter returns "".
            Dim cm As BindingSource = TryCast(MyBase.DataSource, BindingSource)
            If cm IsNot Nothing Then cm.Filter = value
        End Set
        Get
            Dim cm As BindingSource = TryCast(MyBase.DataSource, BindingSource)
            If cm IsNot Nothing Then
                Return cm.Filter
            Else
                Return ""
            End If
        End Get
    End Property


#End Region



End Class
