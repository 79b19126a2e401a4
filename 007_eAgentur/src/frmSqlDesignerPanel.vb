' Data-pane form for editing a stored designer query across three tabs: a visual designer, a
' column configurator and a query analyzer. Switching tabs moves state between them: the
' configurator is loaded from the designer, and the analyzer gets the designer's SQL and column
' configuration before running the query. Fill loads the XML definition from the data block into
' the designer. Save writes the XML and generated SQL back into the row and fills in defaults for
' title, group, category and type. A version-1 definition disables the designer and blocks saving.
Imports System.Windows.Forms
Imports mimevel

Public Class frmSqlDesignerPanel
    Inherits frmDataPaneForm

    Private mbOldQueryDefinition As Boolean = False
    Private moColumnConfigurator As ucSqlDesignerColumnConfigurator = New ucSqlDesignerColumnConfigurator()
    Private moQueryAnalyzer As ucQueryAnalyzer
    Private WithEvents moSqlDesigner As ucSqlDesigner
    Private mbApplyColumnConfigurations As Boolean = True

    Public Sub New(oDataExplorer As eAgentur.ucDataExplorer)
        MyBase.New(oDataExplorer)

        Me.InitializeComponent()
        Me.Initialized = True
        Me.DataBlock = Me.DataBlock

        ' Grid edits in the configurator are pushed back into the designer, and the configurator's
        ' Changed event reuses the designer's change handler, so edits on either tab mark the pane
        ' as changed.
        AddHandler moColumnConfigurator.UcDataGridView1.CellValueChanged, AddressOf ColumnConfiguratorColumnConfigurationsChanged
        AddHandler moColumnConfigurator.Changed, AddressOf moSqlDesigner_Change

        moSqlDesigner = New ucSqlDesigner(Me.DataBlock, Me)
        moSqlDesigner.Dock = DockStyle.Fill
        Me.tabQueryDesigner.TabPages(0).Controls.Add(moSqlDesigner)

        moColumnConfigurator.Dock = DockStyle.Fill
        Me.tabQueryDesigner.TabPages(1).Controls.Add(moColumnConfigurator)

        moQueryAnalyzer = New ucQueryAnalyzer(Me.DataBlock)
        ' Without fnQueryDesignerShowSql the SQL editor is hidden entirely; only when that right
        ' is held but fnShowtracer is not does the editor stay visible yet read-only.
        If Not RightsManager.CheckRight("fnQueryDesignerShowSql", "") Then
            moQueryAnalyzer.HideSqlEditor()
        ElseIf Not RightsManager.CheckRight("fnShowtracer", "") Then
            moQueryAnalyzer.ctrCodeEditor.ctrCodeEditor.ReadOnly = True
        End If

        moQueryAnalyzer.bRestoreOldColumnValuesOnUpdate = False
        moQueryAnalyzer.Dock = DockStyle.Fill
        Me.tabQueryDesigner.TabPages(2).Controls.Add(moQueryAnalyzer)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Icon = res.Instances.Icon("eAgentur")
    End Sub

    Public Sub frmSqlDesignerPanel_load(sender As Object, e As EventArgs) Handles Me.Load
        If Not clTheme.IsSystemTheme Then
            tpSqlQuery.UseVisualStyleBackColor = False
            tpVisualDesigner.UseVisualStyleBackColor = False
            tabColumnConfigurationSettings.UseVisualStyleBackColor = False
        End If
    End Sub

    Private Sub TabQueryDesigner_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabQueryDesigner.SelectedIndexChanged
        'If the column configuration is selected, update the data grid view
        If tabQueryDesigner.SelectedIndex = 1 Then
            moColumnConfigurator.LoadColumnConfiguration(moSqlDesigner.GetColumnConfiguration(False))
            Return
        End If

        'If the QueryAnalyzer is selected, update with the current SQL contents, and run the query
        If tabQueryDesigner.SelectedIndex = 2 Then
            ' The analyzer gets a freshly built column configuration and the designer's current
            ' SQL, and the query is rerun each time this tab is opened.
            If mbApplyColumnConfigurations Then
                Dim columnConfiguration = moSqlDesigner.GetColumnConfiguration(False)
                ucSqlDesignerColumnConfigurator.ProzessColumnConfiguration(columnConfiguration)
                moQueryAnalyzer.SetColumnConfiguration(columnConfiguration)
            Else
                moQueryAnalyzer.SetColumnConfiguration(Nothing)
            End If
            moQueryAnalyzer.SetQuery(moSqlDesigner.GetAsSql())
            moQueryAnalyzer.RunQuery("")
        End If
    End Sub

    Private Sub moSqlDesigner_Change(Sender As Object, e As EventArgs) Handles moSqlDesigner.Change
        Me.RaiseChanged(Me, "90")
    End Sub

    Public Overrides Sub Fill(nMode As eAgentur.clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        MyBase.Fill(nMode, oIdentifier)

        Dim sXml As String
        With Me.DataBlock.FieldData("90836")
            sXml = .ValueString
        End With

        ' An empty definition field 90836 loads the designer from an empty XDocument instead of
        ' parsing.
        If mdTools.IsEmpty(sXml) Then
            Me.moSqlDesigner.LoadFromXml(New XDocument)

        Else
            Dim oDoc As XDocument = XDocument.Parse(sXml)
            Dim oXRoot As XElement = oDoc.Element("Root")

            ' A Root element whose Version attribute is "1" marks an outdated definition: the user
            ' is shown the stored SQL from field 90003, the designer is disabled, and
            ' mbOldQueryDefinition makes Save refuse; any other definition clears the flag and is
            ' loaded.
            If oXRoot IsNot Nothing AndAlso oXRoot.Attribute("Version").Value = "1" Then
                ShowInfo(
                    _T("Querydefinition kann nicht angezeigt werden", Nothing),
                    _TF("Die Querydefinition der Abfrage ist veraltet (Version {0}) und kann nicht angezeigt werden. Die hinterlegte Abfrage ist unter ""Abfrage"" zu sehen.", "1"), Nothing, Me.DataBlock.FieldData("90003").ValueString, Nothing)
                Me.moSqlDesigner.Enabled = False
                Me.mbOldQueryDefinition = True
            Else
                Me.mbOldQueryDefinition = False
                Me.moSqlDesigner.LoadFromXml(oDoc)
            End If
        End If
    End Sub

    Public Overrides Sub Save(Optional ByVal oSaveSession As eAgentur.clDataBlock.clSaveSession = Nothing)
        ' The outdated check runs before MyBase.Save, so nothing is saved for a version-1
        ' definition.
        If Me.mbOldQueryDefinition Then
            ShowInfo(
                _T("Querydefinition kann nicht gespeichert werden", Nothing),
                _T("Die Querydefinition kann mit dieser Designer-Version nicht gespeichert werden, " &
                   "da die die Abfrage-Definition veraltet ist. Bitte nehmen Sie kleine Änderungen direkt " &
                   "im Text ""Abfrage"" vor.", Nothing), Nothing, Nothing, Nothing)

            Exit Sub
        End If

        MyBase.Save(oSaveSession)

        With Me.DataBlock.GetRow(Me.FillBase, False, False)
            If .Status <> clRowData.enRowStatus.enEmpty Then

                ' A row without a title in field 90001 prompts for one; cancelling or entering an
                ' empty title leaves the method here, after MyBase.Save has already run but before
                ' the definition is written.
                If mdTools.IsEmpty(.FieldData("90001", Nothing).ValueStringNullable) Then
                    Dim sQueryTitel As String = String.Empty
                    If TextInputBox(Me, _T("Querydesigner", Nothing), _T("Geben Sie bitte einen Titel für die Designerabfrage ein", Nothing), sQueryTitel, Nothing, Nothing) <> DialogResult.OK Then Exit Sub

                    If mdTools.IsEmpty(sQueryTitel) Then Exit Sub

                    .SetFieldData("90001", sQueryTitel, False)
                End If

                ' An empty group field 90697 defaults to _SavedQueries.
                If mdTools.IsEmpty(.FieldData("90697", Nothing).ValueStringNullable) Then
                    .SetFieldData("90697", "_SavedQueries", False)
                End If
            End If

            ' Wenn Kategorie und Typ noch nicht bestimmt sind, auf "Verteiler" setzen (False=Felder nicht als geändert markieren)
            If .FieldData("90005", Nothing).ValueInteger = 0 Then .SetFieldData("90005", mdReport.enReportCategory.enRC_DistributionList, False)
            If .FieldData("90801", Nothing).ValueInteger = 0 Then .SetFieldData("90801", mdReport.enReportType.enRT_SavedQueryDesigner, False)

            ' The XML definition and its generated SQL are written together, then the row itself
            ' is saved to the data block.
            .SetFieldData(New clRowData.clFieldData("90836", Me.moSqlDesigner.GetAsXDocument.ToString))
            .SetFieldData("90003", Me.moSqlDesigner.GetAsSql, False) ' den angezeigten Text nicht als geändert melden
            .Save(Me.DataBlock, Nothing, Nothing)
        End With
    End Sub

    Private Sub ColumnConfiguratorColumnConfigurationsChanged(sender As Object, e As EventArgs)
        ' Reads the whole configuration back from the configurator on each cell change rather than
        ' applying only the edited cell.
        moSqlDesigner.SetColumnConfiguration(moColumnConfigurator.GetColumnConfiguration())
    End Sub

End Class
