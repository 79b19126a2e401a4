' Edits the stored mimevelOnline API configuration in two ways: as an editor built by reflection
' from the configuration object, and as raw XML text. LoadConfig parses the saved XML or creates a
' default object, and ShowConfig then builds one group box for each top-level property and one
' input control for each of its child properties. Each input control carries a "Section~Property"
' tag, which ctrValue_ValueChanged reads to write the edited value back into mConfig through
' SetValue. The report and form grids instead get their values from pickers opened by
' double-click, and Save or OK serializes mConfig back into the database property.
Imports System.Reflection
Imports mimevel.common.Exceptions

Public Class frmMimevelOnlineAPIConfigurationEditor
    Inherits frmManagedForm

    ''' <summary>
    ''' The configuration object that the generated controls edit. It is set by LoadConfig and
    ''' serialized by Save.
    ''' </summary>
    Private mConfig As clMimevelOnlineAPIConfiguration
    ''' <summary>
    ''' Position and size template, copied in the constructor from the hidden designer label, value
    ''' box and group box, for the controls that ShowConfig generates.
    ''' </summary>
    Private lblPosX As Integer = 0
    Private lblPosY As Integer = 0
    Private txtPosX As Integer = 0
    Private txtPosY As Integer = 0
    Private frmPosX As Integer = 0
    Private frmPosY As Integer = 0
    Private lblSize As Size
    Private txtSize As Size
    Private frmSize As Size

    ''' <summary>
    ''' The base load runs before translation, so the translated title and icon are in place before
    ''' LoadConfig builds the editor.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        Me.Text = _T("mimevelOnline API Konfiguration")
        Me.Icon = IconStore.GetImageAsIcon("change", 16)
        LoadConfig()
    End Sub

    ''' <summary>
    ''' The designer controls lblkey1, txtValue1 and frmGroupSetting1 only serve as layout
    ''' templates: the two value controls are hidden and disabled, and the geometry of all three is
    ''' recorded before OnLoad calls ShowConfig.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, False)

        InitializeComponent()
        Me.Initialized = True
        lblkey1.Visible = False
        txtValue1.IsVisible = False
        txtValue1.Enabled = False
        Me.lblPosX = lblkey1.Location.X
        Me.lblPosY = lblkey1.Location.Y
        Me.txtPosX = txtValue1.Location.X
        Me.txtPosY = txtValue1.Location.Y
        Me.frmPosX = frmGroupSetting1.Location.X
        Me.frmPosY = frmGroupSetting1.Location.Y
        Me.lblSize = New Size(lblkey1.Size.Width, lblkey1.Size.Height)
        Me.txtSize = New Size(txtValue1.Size.Width, txtValue1.Size.Height)
        Me.frmSize = New Size(frmGroupSetting1.Size.Width, frmGroupSetting1.Size.Height)
    End Sub

    Private Sub LoadConfig()
        ' An empty stored string means nothing has been saved yet, so a fresh object is created
        ' and its CheckDefinitions is run instead of parsing.
        If Settings.DBProps.MimevelOnlineAPIConfiguration.StringValue.Length > 0 Then
            Me.mConfig = clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.StringValue)
        Else
            Me.mConfig = New clMimevelOnlineAPIConfiguration()
            Me.mConfig.CheckDefinitions()
        End If
        ' The text tab shows the XML of the loaded or default object, not the raw stored string,
        ' so both views start from the same state.
        Me.txtSettings.Text = clMimevelOnlineAPIConfiguration.ToXML(Me.mConfig)
        ShowConfig()
    End Sub

    Private Sub ShowConfig()
        If Me.mConfig IsNot Nothing Then
            ' Rebuilding starts from an empty tab page, so calling ShowConfig again replaces the
            ' previous controls instead of stacking new ones on them.
            paramTabPage.Controls.Clear()
            Try
                Dim rowCount As Integer = 0
                Dim grpCount As Integer = 0
                ' Layout units: each child row takes 25 px inside its group, and each group is 27
                ' px per row plus a 20 px margin tall.
                Dim grpMarginTop = 20
                ' Each top-level property of the configuration becomes one group box, and each of
                ' its child properties other than Version becomes one label and value row.
                For Each prop As PropertyInfo In Me.mConfig.GetType.GetProperties()
                    Dim childCount = 0
                    Dim grp = New GroupBox
                    grp.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
                    ' The height is a placeholder (childCount is still 0, giving 20 px) and is set
                    ' again at the end of the loop once the rows are counted.
                    grp.Size = New Size(frmSize.Width, (childCount) * (27) + grpMarginTop)
                    ' The vertical offset stacks the groups. If the first group has 3 rows, the
                    ' second starts at frmPosY + 3*27 + 1*20 + 2 = frmPosY + 103, just below the
                    ' first group's 3*27 + 20 = 101 px height.
                    grp.Location = New Point(frmPosX, frmPosY + (rowCount * 27) + (grpCount * grpMarginTop) + 2)
                    grp.Text = _T(prop.Name)
                    paramTabPage.Controls.Add(grp)

                    Dim propType As Type = prop.[GetType]()
                    Dim sectObj As Object = prop.GetValue(Me.mConfig)

                    Dim schem = sectObj.GetType.GetProperties()
                    For Each childProp In sectObj.GetType.GetProperties()
                        ' Version is left out of the editor, and the Version column is likewise
                        ' removed from the grids below.
                        If (childProp.Name <> "Version") Then
                            Dim lbl = New Label
                            lbl.Size = Me.lblSize
                            ' The coordinates are relative to the group box, because the label is
                            ' added to grp.Controls, so each group's rows start again at lblPosY.
                            lbl.Location = New Point(Me.lblPosX, Me.lblPosY + (25 * (childCount)))
                            lbl.Text = _T(childProp.Name)
                            lbl.Name = "key_" + childProp.Name
                            grp.Controls.Add(lbl)

                            Dim childType As Type = childProp.PropertyType
                            Dim ctrValue As Control = Nothing
                            ' Selects the editor control by the child property's declared type.
                            ' The order does not matter, because each Case compares one exact
                            ' Type.
                            Select Case childType
                                Case GetType(String)
                                    Dim value_txt = New ucCustomFormTextBox
                                    value_txt.Name = "txt" + childProp.Name
                                    value_txt.Size = New Size(Me.txtSize.Width, Me.txtSize.Height)
                                    value_txt.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (childCount)))
                                    value_txt.Text = MakeText(childProp.GetValue(sectObj))
                                    AddHandler value_txt.TextChanged, AddressOf ctrValue_ValueChanged
                                    ctrValue = value_txt
                                Case GetType(Boolean)
                                    Dim value_chk = New ucCustomFormCheckBox
                                    value_chk.Name = "chk" + childProp.Name
                                    value_chk.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (childCount)))
                                    value_chk.Checked = MakeBool(childProp.GetValue(sectObj))
                                    AddHandler value_chk.CheckedChanged, AddressOf ctrValue_ValueChanged
                                    ctrValue = value_chk
                                Case GetType(Short), GetType(Integer), GetType(Long), GetType(Decimal), GetType(Double)
                                    Dim numeric = New NumericUpDown
                                    numeric.Name = "txt" + childProp.Name
                                    numeric.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (childCount)))
                                    numeric.Size = New Size(Me.txtSize.Width, numeric.Height)
                                    numeric.Maximum = New Decimal(New Integer() {-1, -1, -1, 0})
                                    numeric.Minimum = New Decimal(New Integer() {-1, -1, -1, -2147483648})
                                    If childType Is GetType(Decimal) OrElse childType Is GetType(Double) Then
                                        numeric.DecimalPlaces = 2
                                        numeric.Value = MakeDecimal(childProp.GetValue(sectObj))
                                    Else
                                        numeric.Value = MakeInt(childProp.GetValue(sectObj))
                                    End If
                                    AddHandler numeric.ValueChanged, AddressOf ctrValue_ValueChanged
                                    ctrValue = numeric
                                Case GetType(String())
                                    Dim value_txt = New ucCustomFormTextBox
                                    value_txt.Name = "txt" + childProp.Name
                                    value_txt.Size = New Size(Me.txtSize.Width, Me.txtSize.Height)
                                    value_txt.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (childCount)))
                                    ' A string array is shown as comma-joined text. SetValue
                                    ' splits it again on ",", so {"a","b"} becomes "a,b" and then
                                    ' {"a","b"} again.
                                    value_txt.Text = String.Join(",", CType(childProp.GetValue(sectObj), String()))
                                    AddHandler value_txt.TextChanged, AddressOf ctrValue_ValueChanged
                                    ctrValue = value_txt
                                Case GetType(clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport()), GetType(clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport())
                                    ' A count of 1 means only this row's label is in the group
                                    ' yet, so the double-click hint is added to the title only
                                    ' when the grid is the group's first row.
                                    If grp.Controls.Count = 1 Then
                                        grp.Text += _T(" - (Reportauswahl durch Doppelklick im Grid)")
                                    End If
                                    Dim ctrGrid = New ucCustomDataGridView
                                    ctrGrid.Size = New Size(Me.txtSize.Width, 120)
                                    ctrGrid.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (childCount)))
                                    AddHandler ctrGrid.CellValueChanged, AddressOf ctrValue_ValueChanged
                                    ' The array elements are copied into a binding list so the
                                    ' grid can bind to them. A null property value leaves the grid
                                    ' empty.
                                    Dim list = New clBindingListView(Of clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport)
                                    Dim colls = childProp.GetValue(sectObj)
                                    If colls IsNot Nothing Then
                                        list.AddRange(CType(colls, clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport()))
                                    End If
                                    ctrGrid.DataSource = list
                                    Dim col As DataGridViewColumn = Nothing
                                    ' The last column named Version is found first and removed
                                    ' after the loop, because removing a column while iterating
                                    ' the collection would invalidate the enumeration.
                                    For Each c As DataGridViewColumn In ctrGrid.Columns
                                        If c.Name = "Version" Then
                                            col = c
                                        End If
                                    Next
                                    If col IsNot Nothing Then
                                        ctrGrid.Columns.Remove(col)
                                    End If
                                    AddHandler ctrGrid.CellDoubleClick, AddressOf ctrReportGrid_CellDoubleClick

                                    ' The grid reserves 4 extra rows. With the usual +1 below it
                                    ' takes 5 * 25 = 125 px, enough for its 120 px height before
                                    ' the next row.
                                    childCount += 4
                                    ctrValue = ctrGrid
                                    ctrGrid.AutoFitColumns()
                                Case GetType(clMimevelOnlineAPIConfiguration.clFormSettings.clDefaultForm()), GetType(clMimevelOnlineAPIConfiguration.clFormSettings.clCustomForm())
                                    If grp.Controls.Count = 1 Then
                                        grp.Text += _T(" - (Formauswahl durch Doppelklick im Grid)")
                                    End If
                                    Dim ctrGrid = New ucCustomDataGridView
                                    ctrGrid.Size = New Size(Me.txtSize.Width, 120)
                                    ctrGrid.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (childCount)))
                                    AddHandler ctrGrid.CellValueChanged, AddressOf ctrValue_ValueChanged
                                    Dim list = New clBindingListView(Of clMimevelOnlineAPIConfiguration.clFormSettings.clDefaultForm)
                                    Dim colls = childProp.GetValue(sectObj)
                                    If colls IsNot Nothing Then
                                        list.AddRange(CType(colls, clMimevelOnlineAPIConfiguration.clFormSettings.clDefaultForm()))
                                    End If
                                    ctrGrid.DataSource = list
                                    Dim col As DataGridViewColumn = Nothing
                                    For Each c As DataGridViewColumn In ctrGrid.Columns
                                        If c.Name = "Version" Then
                                            col = c
                                        End If
                                    Next
                                    If col IsNot Nothing Then
                                        ctrGrid.Columns.Remove(col)
                                    End If
                                    AddHandler ctrGrid.CellDoubleClick, AddressOf ctrFormGrid_CellDoubleClick

                                    childCount += 4
                                    ctrValue = ctrGrid
                                    ctrGrid.AutoFitColumns()
                                Case GetType(DateTime)
                                    Dim value_date = New ucCustomFormDateField
                                    value_date.Name = "d" + childProp.Name
                                    value_date.Location = New Point(Me.txtPosX, Me.txtPosY + (25 * (rowCount)))
                                    value_date.DateValue = MakeDate(childProp.GetValue(sectObj))
                                    AddHandler value_date.Changed, AddressOf ctrValue_ValueChanged
                                    paramTabPage.Controls.Add(value_date)
                                ' Any other property type raises an exception. The Catch below
                                ' swallows it, so the groups built so far stay on screen and the
                                ' remaining ones are skipped.
                                Case Else
                                    Throw New MimevelException(String.Format("Type {0} is not implemented yet", childType))
                            End Select


                            If ctrValue IsNot Nothing Then
                                ' The tag "Section~Property" is the only link that
                                ' ctrValue_ValueChanged has back to the configuration property
                                ' this control edits.
                                ctrValue.Tag = prop.Name + "~" + childProp.Name
                                ctrValue.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
                                grp.Controls.Add(ctrValue)
                            End If
                            childCount += 1
                        End If
                    Next
                    ' The final group height comes from its row count: 3 simple rows give 3*27 +
                    ' 20 = 101 px, and one grid row (5 rows) gives 155 px.
                    grp.Size = New Size(frmSize.Width, (childCount) * (27) + grpMarginTop)
                    ' rowCount accumulates the rows of all groups, and grpCount the groups, so
                    ' that the next group's top offset can be computed.
                    rowCount += childCount
                    grpCount += 1
                Next
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

            ' Only the direct children of the tab page (the group boxes) are checked. Any whose
            ' right edge comes within 20 px of the page edge is narrowed by 18 px.
            For Each ctr As Control In paramTabPage.Controls
                If ctr.Location.X + ctr.Size.Width > paramTabPage.Width - 20 Then
                    ctr.Size = New Size(ctr.Width - 18, ctr.Size.Height)
                End If
            Next
        Else
            Me.mConfig = Nothing
            paramTabPage.Controls.Clear()
        End If
    End Sub

    ''' <summary>
    ''' OK saves the object editor's state, so it writes mConfig's XML over anything saved earlier
    ''' with the raw-text button.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Save()
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Stores the edited XML text exactly as typed, without parsing it into mConfig and without
    ''' refreshing the generated controls.
    ''' </summary>
    Private Sub btnSaveText_Click(sender As Object, e As EventArgs) Handles btnSaveText.Click
        Settings.DBProps.MimevelOnlineAPIConfiguration.Value = txtSettings.Text
    End Sub

    ''' <summary>
    ''' Persists the current in-memory object as XML. The optional save session is not used.
    ''' </summary>
    Public Overloads Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Settings.DBProps.MimevelOnlineAPIConfiguration.Value = clMimevelOnlineAPIConfiguration.ToXML(Me.mConfig)
    End Sub

    ''' <summary>
    ''' Shared change handler for the generated controls: it reads the value from the sender by its
    ''' type and, when the tag names a section and a property, writes the value into mConfig.
    ''' </summary>
    Private Sub ctrValue_ValueChanged(sender As Object, e As EventArgs)
        If TypeOf sender Is Control Then
            Dim ctr = CType(sender, Control)
            Dim strTag = MakeText(ctr.Tag)
            Dim prop = ""
            Dim subProp = ""
            Dim oValue As Object = Nothing

            ' A tag without "~" leaves prop and subProp empty, so the guard at the end skips
            ' SetValue.
            If strTag.Contains("~") Then
                prop = strTag.Split("~")(0)
                subProp = strTag.Split("~")(1)
            End If

            ' A tag ending in #date# or #time# marks one half of a date/time pair. The partner
            ' control is found among the same parent's controls by swapping the suffix, and both
            ' are combined into one timestamp.
            If strTag.EndsWith("#date#") OrElse strTag.EndsWith("#time#") Then
                Dim ctrDate As ucCustomFormDateField = Nothing
                Dim ctrTime As ucCustomFormTextBox = Nothing
                If strTag.EndsWith("#date#") Then
                    ctrDate = CType(ctr, ucCustomFormDateField)
                    Dim tag2 = strTag.Replace("#date#", "#time#")
                    For Each ctr2 As Control In ctrDate.Parent.Controls
                        If MakeText(ctr2.Tag).Equals(tag2) Then
                            ctrTime = CType(ctr2, ucCustomFormTextBox)
                            Exit For
                        End If
                    Next
                ElseIf strTag.EndsWith("#time#") Then
                    ctrTime = CType(ctr, ucCustomFormTextBox)
                    Dim tag2 = strTag.Replace("#time#", "#date#")
                    For Each ctr2 As Control In ctrTime.Parent.Controls
                        If MakeText(ctr2.Tag).Equals(tag2) Then
                            ctrDate = CType(ctr2, ucCustomFormDateField)
                            Exit For
                        End If
                    Next
                End If
                ' The pair suffix is removed so that subProp matches the plain property name that
                ' SetValue looks up.
                subProp = subProp.Replace("#time#", "").Replace("#date#", "")
                Dim objTimestamp As New TimestampController(ctrDate, ctrTime)
                oValue = objTimestamp.Timestamp
            ElseIf TypeOf ctr Is TextBox Then
                oValue = (CType(ctr, TextBox)).Text
            ElseIf TypeOf ctr Is CheckBox Then
                oValue = (CType(ctr, CheckBox)).Checked
            ElseIf TypeOf ctr Is NumericUpDown Then
                oValue = (CType(ctr, NumericUpDown)).Value
            ElseIf TypeOf ctr Is ucCustomFormDateField Then
                oValue = (CType(ctr, ucCustomFormDateField)).Value
            ElseIf TypeOf ctr Is ucCustomFormComboBox Then
                oValue = (CType(ctr, ucCustomFormComboBox)).Data
            ElseIf TypeOf ctr Is ucDataGridView Then
                ' A grid sender clears prop, so SetValue is never called for it. Grid data reaches
                ' the configuration only through the bound items themselves.
                Dim valueSource = (CType(ctr, ucDataGridView)).DataSource
                prop = ""
                oValue = valueSource
            End If
            ' The value is written only when the tag had a non-empty section and property on both
            ' sides of "~".
            If (IsNotEmpty(prop) AndAlso IsNotEmpty(subProp)) Then
                SetValue(oValue, prop, subProp)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A double-click in a report grid replaces the row's Value with the report chosen in the
    ''' picker, starting from the current Value.
    ''' </summary>
    Private Sub ctrReportGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Header cells have index -1 and are excluded. Only column index 1 opens the picker.
        If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 AndAlso e.ColumnIndex = 1 Then
            Dim data = CType(sender, ucDataGridView).Rows(e.RowIndex).DataBoundItem
            If TypeOf data Is clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport Then
                With CType(data, clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport)
                    .Value = AskReport(.Key, .Value)
                End With
            ElseIf TypeOf data Is clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport Then
                With CType(data, clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport)
                    .Value = AskReport(.Key, .Value)
                End With
            End If
        End If
    End Sub

    Private Sub ctrFormGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 AndAlso e.ColumnIndex = 1 Then
            Dim data = CType(sender, ucDataGridView).Rows(e.RowIndex).DataBoundItem
            If TypeOf data Is clMimevelOnlineAPIConfiguration.clFormSettings.clDefaultForm Then
                With CType(data, clMimevelOnlineAPIConfiguration.clFormSettings.clDefaultForm)
                    .Value = AskForm(.Key, .Value)
                End With
            ElseIf TypeOf data Is clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport Then
                With CType(data, clMimevelOnlineAPIConfiguration.clFormSettings.clCustomForm)
                    .Value = AskForm(.Key, .Value)
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a searchable picker on a cloned data block, captioned with the category, and returns
    ''' the chosen ID, which becomes the row's new Value.
    ''' </summary>
    Private Function AskReport(ByVal strCategory As String, ByVal strOldReportID As String) As String
        Dim oDataBlock As clDataBlock = GetRunningMainForm.DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)
        ' When the data engine's CheckUniqueID returns True for the old ID, the preselection is
        ' dropped and the picker opens without a current choice.
        If oDataBlock.GetDataEngine.CheckUniqueID(New clRowIdentifier(strOldReportID, eAgentur.xtbl.RE.Table)) Then
            strOldReportID = ""
        End If

        Return frmComboBoxBox.AskEx(oDataBlock, "", _TF("Bericht für {0}:", strCategory), "list,90", strOldReportID, Me, frmComboBoxBox.enStyle.enSearchBox)
    End Function

    ''' <summary>
    ''' Works like AskReport but for forms: it uses the other table and list and passes an extra
    ''' list filter to the picker.
    ''' </summary>
    Private Function AskForm(ByVal strCategory As String, ByVal strFormID As String) As String
        Dim oDataBlock As clDataBlock = GetRunningMainForm.DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)
        If oDataBlock.GetDataEngine.CheckUniqueID(New clRowIdentifier(strFormID, eAgentur.xtbl.CF.Table)) Then
            strFormID = ""
        End If

        Return frmComboBoxBox.AskEx(oDataBlock, "", _TF("Oberfläche für {0}:", strCategory), "list,91", strFormID, Me, frmComboBoxBox.enStyle.enSearchBox, "listfilter,91802," & 4 & "?91802," & 5)
    End Function

    ''' <summary>
    ''' Finds the section property named strProp on mConfig, then its child property named
    ''' strSubProp, and assigns the converted value. Names match exactly, including case.
    ''' </summary>
    Private Sub SetValue(oObject As Object, strProp As String, strSubProp As String)
        Try
            For Each prop As PropertyInfo In Me.mConfig.GetType.GetProperties()
                If prop.Name.Equals(strProp) Then
                    Dim propType As Type = prop.[GetType]()
                    Dim sectObj As Object = prop.GetValue(Me.mConfig)
                    For Each childProp In sectObj.GetType.GetProperties()
                        If childProp.Name.Equals(strSubProp) Then
                            Dim childType As Type = childProp.PropertyType
                            ' Integer targets go through MakeInt, and string arrays are split from
                            ' comma text. Every other type is assigned as received from the
                            ' control.
                            Select Case childType
                                Case GetType(Integer)
                                    childProp.SetValue(sectObj, MakeInt(oObject))
                                Case GetType(String())
                                    ' The split does not trim, so "a, b" is stored as "a" and "
                                    ' b".
                                    childProp.SetValue(sectObj, CType(oObject, String).Split(","))
                                Case Else
                                    childProp.SetValue(sectObj, oObject)
                            End Select
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ShowError(ex)
        End Try

    End Sub

End Class
