' Wraps a clSqlDesigner model and rebuilds its controls from that model after each change. The
' left side holds the base-table combo, the list of selected tables, a combo of joinable tables
' and a remove button, above the field tiles of the table chosen in the list. The right side holds
' the select panel above the where panel. Tile events and panel controls call AddField,
' RemoveFields and AddCondition, which change the model, rebuild the affected panel and raise
' Change. Loading XML rebuilds everything with mbLoading set, so no Change is raised while
' loading.
Imports System.Xml.Linq

''' <summary>
''' The visual query designer (frmSqlDesigner, frmSqlDesignerPanel, sub-selects) on the model of
''' clSqlDesigner: a base table and the tables joined to it, their fields as tiles, the selected
''' fields and the conditions. A tile is selected by double click or by dragging it onto the
''' select or the where panel.
''' </summary>
Public Class ucSqlDesigner
    Inherits UserControl

    Public Event Change(Sender As Object, e As EventArgs)

    ''' <summary>
    ''' The data block is passed to every table, field and sub-select created here, and to the join
    ''' lookup.
    ''' </summary>
    Private ReadOnly moDataBlock As clDataBlock
    Private ReadOnly moParent As Control
    Private moDesigner As clSqlDesigner
    Private ReadOnly moDragDropManager As DragAndDropManager
    ''' <summary>
    ''' Passed to CreateControl of every select and where control; it is fixed at False.
    ''' </summary>
    Private ReadOnly mbShowSqlName As Boolean = False
    ''' <summary>
    ''' Set only during RebuildAll. While set, it suppresses Change and the list's selection handler
    ''' while the controls are refilled.
    ''' </summary>
    Private mbLoading As Boolean

    Private WithEvents cboBaseTable As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Value", .ValueMember = "Key"}
    Private WithEvents lstTables As New ListBox With {.Dock = DockStyle.Top, .Height = 90}
    Private WithEvents cboJoinTable As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents btnRemoveTable As New Button With {.Dock = DockStyle.Top, .Text = _T("Tabelle entfernen", Nothing)}
    Private ReadOnly flpFields As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
    Private ReadOnly pnlSelect As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
    Private ReadOnly pnlWhere As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}

    Public Sub New(DataBlock As clDataBlock, oParent As Control, Optional xLoad As XDocument = Nothing)
        moDataBlock = DataBlock
        moParent = oParent
        moDesigner = New clSqlDesigner(DataBlock)

        Dim splMain As New SplitContainer With {.Dock = DockStyle.Fill, .SplitterDistance = 260}
        Dim splPanels As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        ' Top-docked controls later in this list are laid out first, so cboBaseTable ends up at
        ' the very top and flpFields fills the space below the remove button.
        splMain.Panel1.Controls.AddRange({flpFields, btnRemoveTable, cboJoinTable, lstTables, cboBaseTable})
        splPanels.Panel1.Controls.Add(pnlSelect)
        splPanels.Panel2.Controls.Add(pnlWhere)
        splMain.Panel2.Controls.Add(splPanels)
        Controls.Add(splMain)
        ' The select and where panels are registered as the drop targets that tiles report through
        ' DroppedOn.
        moDragDropManager = New DragAndDropManager(Me, {pnlSelect, pnlWhere})

        ' Offers the same tables as the classic designer, with TableID as the value and
        ' FriendlyName as the text.
        cboBaseTable.DataSource = (From oTable In mdGlobals.TableMap.Values Where Not oTable.IsHiddenInReportDesigner
                                   Order By oTable.FriendlyName
                                   Select New KeyValuePair(Of String, String)(oTable.TableID, oTable.FriendlyName)).ToList()
        ' No base table is chosen at first; LoadFromXml or the user sets one.
        cboBaseTable.SelectedIndex = -1
        If xLoad IsNot Nothing Then LoadFromXml(xLoad)
    End Sub

#Region "Model"

    Public Sub LoadFromXml(xDoc As XDocument)
        moDesigner.LoadFromXml(xDoc)
        RebuildAll()
    End Sub

    Public Function GetAsXDocument() As XDocument
        Return moDesigner.GetAsXml()
    End Function

    Public Function GetAsSql() As String
        Return moDesigner.GetAsSql()
    End Function

    Public Function GetColumnConfiguration(bFromAllControls As Boolean) As XElement
        Return moDesigner.GetColumnConfiguration(bFromAllControls)
    End Function

    Public Sub SetColumnConfiguration(xColumns As XElement)
        ' With Nothing, the model's columns stay as they are, but the select panel is still
        ' rebuilt.
        If xColumns IsNot Nothing Then moDesigner.SetColumnConfiguration(xColumns)
        RebuildSelectPanel()
    End Sub

    Private Sub OnChanged()
        If Not mbLoading Then RaiseEvent Change(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Tables"

    Private Sub RebuildAll()
        mbLoading = True
        Try
            ' The base table is the one without a parent table. In an empty model, "" leaves the
            ' combo without a selection. Setting SelectedValue in code does not raise
            ' SelectionChangeCommitted, so the model is not reset here.
            Dim oBase As clSqlDesignerSelectedTableBase = moDesigner.GetSelectedTableList().FirstOrDefault(Function(t) Not t.HasParentTable)
            cboBaseTable.SelectedValue = If(oBase?.moTable?.TableID, "")
            RebuildTableList(oBase)
            RebuildSelectPanel()
            RebuildWherePanel()
        Finally
            mbLoading = False
        End Try
    End Sub

    Private Sub RebuildTableList(oSelect As clSqlDesignerSelectedTableBase)
        lstTables.DisplayMember = "Value"
        lstTables.DataSource = moDesigner.GetSelectedTableList().Select(Function(t) New KeyValuePair(Of clSqlDesignerSelectedTableBase, String)(t, t.moTable.FriendlyName & " (" & t.GetAlias() & ")")).ToList()
        ' ShowTable is called explicitly because lstTables_SelectedIndexChanged skips its work
        ' while mbLoading is set.
        If oSelect IsNot Nothing Then lstTables.SelectedIndex = moDesigner.GetSelectedTableList().IndexOf(oSelect)
        ShowTable(oSelect)
    End Sub

    Private ReadOnly Property SelectedTable As clSqlDesignerSelectedTableBase
        Get
            If lstTables.SelectedItem Is Nothing Then Return Nothing
            Return DirectCast(lstTables.SelectedItem, KeyValuePair(Of clSqlDesignerSelectedTableBase, String)).Key
        End Get
    End Property

    Private Sub cboBaseTable_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboBaseTable.SelectionChangeCommitted
        Dim strTableID As String = MakeText(cboBaseTable.SelectedValue)
        ' Committing without a table key changes nothing.
        If String.IsNullOrEmpty(strTableID) Then Return
        For Each oTable In moDesigner.GetSelectedTableList().Where(Function(t) Not t.HasParentTable)
            moDesigner.RemoveSelectedTable(oTable)
        Next
        ' Every table without a parent is removed and replaced by the new base table. The select
        ' and where panels are rebuilt afterwards, since the removal can drop fields and
        ' conditions from the model.
        Dim oBase As New clSqlDesignerSelectedTable(moDataBlock, mdGlobals.TableMap(strTableID))
        moDesigner.AddSelectedTable(oBase)
        RebuildTableList(oBase)
        RebuildSelectPanel()
        RebuildWherePanel()
        OnChanged()
    End Sub

    Private Sub lstTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstTables.SelectedIndexChanged
        If Not mbLoading Then ShowTable(SelectedTable)
    End Sub

    Private Sub cboJoinTable_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboJoinTable.SelectionChangeCommitted
        If SelectedTable Is Nothing OrElse cboJoinTable.SelectedItem Is Nothing Then Return
        ' The new table is joined to the table selected in the list, which is passed as its
        ' parent. Only the table list is rebuilt, since a join adds no fields or conditions.
        Dim oJoined As New clSqlDesignerSelectedTable(moDataBlock, DirectCast(cboJoinTable.SelectedItem, KeyValuePair(Of mdFieldmap.TableMap.Entry, String)).Key, SelectedTable)
        moDesigner.AddSelectedTable(oJoined)
        RebuildTableList(oJoined)
        OnChanged()
    End Sub

    Private Sub btnRemoveTable_Click(sender As Object, e As EventArgs) Handles btnRemoveTable.Click
        If SelectedTable Is Nothing Then Return
        moDesigner.RemoveSelectedTable(SelectedTable)
        ' After removal, the first remaining table is shown; when none is left, Nothing empties
        ' the tiles and the join combo.
        RebuildTableList(moDesigner.GetSelectedTableList().FirstOrDefault())
        RebuildSelectPanel()
        RebuildWherePanel()
        OnChanged()
    End Sub

    ''' <summary>Shows the tiles of the table's fields and the tables that can be joined to it.</summary>
    Private Sub ShowTable(oTable As clSqlDesignerSelectedTableBase)
        flpFields.SuspendLayout()
        flpFields.Controls.Clear()
        ' The old list is detached first, so the join combo is empty when no table is shown.
        cboJoinTable.DataSource = Nothing
        If oTable IsNot Nothing Then
            cboJoinTable.DisplayMember = "Value"
            ' Offers the tables that FindJoinableTables finds for this table. SelectedIndex -1
            ' ensures any later commit is a real choice by the user.
            cboJoinTable.DataSource = clSqlDesignerSelectedTable.clTableJoinManager.FindJoinableTables(moDataBlock, oTable.moTable).Keys.
                Select(Function(t) New KeyValuePair(Of mdFieldmap.TableMap.Entry, String)(t, t.FriendlyName)).ToList()
            cboJoinTable.SelectedIndex = -1

            Dim oAll As New ucTableFieldCollection(moDragDropManager)
            Dim colTiles As New List(Of ucTableField)
            For Each oField In oTable.moTable.Fields
                Dim oTile As New ucTableField(moDragDropManager, moDataBlock, oField, oTable)
                ' Each tile receives the model's selected fields for this field of this table
                ' instance, so a table joined twice tracks its selections separately.
                oTile.moListOfSelectedFields.AddRange(moDesigner.GetSelectedFieldList().OfType(Of clSqlDesignerSelectedField)().Where(Function(f) f.moField Is oField AndAlso f.moTable Is oTable))
                AddHandler oTile.FieldWasSelected, Sub(f, p) AddField(f)
                AddHandler oTile.FieldWasDeselected, Sub(l) RemoveFields(l)
                AddHandler oTile.ConditionWasSelected, Sub(c, p) AddCondition(c)
                colTiles.Add(oTile)
            Next
            ' Select-all selects only tiles that have no selected field yet, so no field is added
            ' twice; deselect-all calls every tile.
            AddHandler oAll.FieldCollectionWasSelected, Sub() colTiles.Where(Function(t) t.moListOfSelectedFields.Count = 0).ToList().ForEach(Sub(t) t.SelectMeSelectPanel(Point.Empty))
            AddHandler oAll.FieldCollectionWasDeselected, Sub() colTiles.ForEach(Sub(t) t.DeselectMeSelectPanel())
            Dim oCustomSelect As New ucCustomSelectField(moDragDropManager)
            ' New calculated and sub-select fields get the first free column name from
            ' GetNewColumnName.
            AddHandler oCustomSelect.AddCalculatedField, Sub(p) AddField(New clSqlDesignerSelectedCustomField(GetNewColumnName()))
            AddHandler oCustomSelect.AddSubSelectField, Sub(p) AddField(New clSqlDesignerSelectedSubSelectField(moDataBlock, GetNewColumnName()))
            Dim oCustomWhere As New ucCustomWhereField(moDragDropManager)
            AddHandler oCustomWhere.AddCustomCondition, Sub(p) AddCondition(New clSqlDesignerSelectedCustomCondition())

            Dim colAll As New List(Of ucSqlFieldBase) From {oAll, oCustomSelect, oCustomWhere}
            colAll.AddRange(colTiles)
            For Each oTile In colAll
                ' The width is set once while building and is not updated when the panel is
                ' resized later.
                oTile.Width = flpFields.ClientSize.Width - 24
                AddHandler oTile.DroppedOn, AddressOf Tile_DroppedOn
                flpFields.Controls.Add(oTile)
            Next
            ' The select status is updated after every tile has been added to the panel.
            colTiles.ForEach(Sub(t) t.UpdateSelectStatus())
        End If
        flpFields.ResumeLayout()
    End Sub

    Private Sub Tile_DroppedOn(sender As ucSqlFieldBase, oPanel As Control, atLocation As Point)
        ' A drop on the select panel selects the field, a drop on the where panel adds a
        ' condition, and a drop anywhere else does nothing.
        If oPanel Is pnlSelect Then
            sender.SelectMeSelectPanel(atLocation)
        ElseIf oPanel Is pnlWhere Then
            sender.SelectMeWherePanel(atLocation)
        End If
    End Sub

    ''' <summary>Column name of a new calculated field or sub-select: "Spalte1", "Spalte2", ...</summary>
    Private Function GetNewColumnName() As String
        ' Counts up from 1 until the name is free: with "Spalte1" and "Spalte3" taken, the result
        ' is "Spalte2". Both the comparison and the result use the translated word.
        Dim colNames = moDesigner.GetSelectedFieldList().Select(Function(f) f.GetColumnName()).ToList()
        Dim n As Integer = 1
        While colNames.Contains(_T("Spalte", Nothing) & n)
            n += 1
        End While
        Return _T("Spalte", Nothing) & n
    End Function

#End Region

#Region "Select and where panel"

    Private Sub AddField(oField As clSqlDesignerSelectedFieldBase)
        moDesigner.AddSelectedField(oField)
        RebuildSelectPanel()
        OnChanged()
    End Sub

    Private Sub RemoveFields(colFields As List(Of clSqlDesignerSelectedFieldBase))
        colFields.ForEach(Sub(f) moDesigner.RemoveSelectedField(f))
        RebuildSelectPanel()
        OnChanged()
    End Sub

    Private Sub AddCondition(oCondition As clSqlDesignerSelectedConditionBase)
        moDesigner.AddSelectedCondition(oCondition)
        RebuildWherePanel()
        OnChanged()
    End Sub

    Private Sub RebuildSelectPanel()
        pnlSelect.SuspendLayout()
        pnlSelect.Controls.Clear()
        For Each oField In moDesigner.GetSelectedFieldList()
            Dim oControl As ISqlSelectedField = oField.CreateControl(mbShowSqlName)
            ' Each rebuild creates new controls with new handlers after the old ones have been
            ' cleared from the panel.
            AddHandler oControl.Changed, Sub(s) OnChanged()
            AddHandler oControl.RemoveRequested, Sub(s)
                                                      ' Removing a field from the select panel also
                                                      ' updates the shown tiles, so their select status
                                                      ' matches the model. Tiles of other tables are
                                                      ' rebuilt from the model the next time ShowTable
                                                      ' runs.
                                                      For Each oTile In flpFields.Controls.OfType(Of ucSqlFieldToSelectBase)()
                                                          oTile.RemoveSelectedField(s.SelectedField)
                                                          oTile.UpdateSelectStatus()
                                                      Next
                                                      RemoveFields(New List(Of clSqlDesignerSelectedFieldBase) From {s.SelectedField})
                                                  End Sub
            If TypeOf oControl Is ucSelectedCustomField Then
                ' The custom field's editor gets the current list of selected fields each time it
                ' asks for it.
                AddHandler DirectCast(oControl, ucSelectedCustomField).RequestAllSelectedFields, Sub(oEditor) oEditor.SetSelectedFields(moDesigner.GetSelectedFieldList())
            End If
            pnlSelect.Controls.Add(DirectCast(oControl, Control))
        Next
        pnlSelect.ResumeLayout()
    End Sub

    Private Sub RebuildWherePanel()
        pnlWhere.SuspendLayout()
        pnlWhere.Controls.Clear()
        For Each oCondition In moDesigner.GetSelectedConditionList()
            Dim oControl As ISqlCondition = oCondition.CreateControl(mbShowSqlName)
            AddHandler oControl.Changed, Sub(s) OnChanged()
            AddHandler oControl.RemoveRequested, Sub(s)
                                                      ' Removing a condition changes only the where panel,
                                                      ' so only that panel is rebuilt.
                                                      moDesigner.RemoveSelectedCondition(s.Condition)
                                                      RebuildWherePanel()
                                                      OnChanged()
                                                  End Sub
            pnlWhere.Controls.Add(DirectCast(oControl, Control))
        Next
        pnlWhere.ResumeLayout()
    End Sub

#End Region

End Class
