' A dialog that takes the user from building a query in a visual designer to viewing its results
' in a query analyzer, and can store and reload query definitions as data rows. The Continue and
' Cancel buttons drive NavigatePanels through a page index: page 0 shows the designer, page 1
' copies the designer's SQL and XML into mstrSqlResult and oXmlResult and runs the query in the
' analyzer, and page 2 closes the dialog with OK. Loading and saving go through moQueryRow, whose
' fields hold the name, the XML definition and the generated SQL. Definitions whose XML root has
' Version 1 are view-only: the designer is disabled, saving is refused and SqlResult returns the
' stored SQL.
Partial Public Class frmSqlDesigner
    Inherits frmManagedForm

    ''' <summary>
    ''' True while the loaded row's XML root has Version 1; it blocks Save, EnableSaveButton and the
    ''' unsaved-changes prompt on closing.
    ''' </summary>
    Private mbOldQueryDefinition As Boolean = False

    ''' <summary>
    ''' Sql Designer
    ''' </summary>
    Private moSqlDesigner As ucSqlDesigner

    ''' <summary>
    ''' Sql Analyzer
    ''' </summary>
    Private moQueryAnalizer As ucQueryAnalyzer

    ''' <summary>
    ''' PageIndex
    ''' </summary>
    Private mnPageIndex As Integer = 0

    ''' <summary>
    ''' When True, the save and load controls are hidden and EnableSaveButton never re-enables
    ''' saving.
    ''' </summary>
    Private mbDisableQueryAnalyzerAndSaveButtons As Boolean

    ''' <summary>
    ''' Holds the constructor's final flag value, which is forced to True whenever saving is
    ''' allowed; it decides whether page 1 shows the analyzer or closes at once.
    ''' </summary>
    Private mbOpenExistingQuery As Boolean

    Private mbCancelClose As Boolean = False

    ''' <summary>
    ''' SQL captured from the designer when moving to page 1; SqlResult falls back to it unless a
    ''' Version 1 row is loaded.
    ''' </summary>
    Private mstrSqlResult As String = ""

    ''' <summary>
    ''' XML captured together with mstrSqlResult; until page 1 is first reached it is an empty
    ''' document.
    ''' </summary>
    Private oXmlResult As New XDocument

    ''' <summary>
    ''' The query row last loaded or created by Save; Save reuses it only while its field 90001
    ''' holds a name.
    ''' </summary>
    Private moQueryRow As clRowData = Nothing

    ''' <summary>
    ''' When False, the analyzer receives no column configuration from the designer.
    ''' </summary>
    Private bApplyColumnConfiguration As Boolean = True

    ''' <summary>
    ''' Raised after a definition is loaded and when Save creates a new row, so the caption can be
    ''' refreshed from moQueryRow.
    ''' </summary>
    Friend Event LoadedDataRowChanged(Sender As Object, e As EventArgs)

    Private strFrmCaption As String = _T("")

    ''' <summary>
    ''' Set True at the start of BtnLoad_Click and set back to False only after a load completes on
    ''' its normal path.
    ''' </summary>
    Friend isLoading As Boolean = False

#Region "Konstruktoren"
    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <remarks></remarks>
    Public Sub New(oDataBlock As clDataBlock)
        Me.New(oDataBlock, False)
    End Sub

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="bDisableQueryAnalyzerAndSaveButtons"></param>
    ''' <remarks></remarks>
    Public Sub New(oDataBlock As clDataBlock, bDisableQueryAnalyzerAndSaveButtons As Boolean)
        Me.New(oDataBlock, bDisableQueryAnalyzerAndSaveButtons, Nothing)
	End Sub

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="bDisableQueryAnalyzerAndSaveButtons"></param>
    ''' <param name="xLoad"></param>
    ''' <remarks></remarks>
    Public Sub New(oDataBlock As clDataBlock, bDisableQueryAnalyzerAndSaveButtons As Boolean, xLoad As XDocument)
        Me.New(oDataBlock, bDisableQueryAnalyzerAndSaveButtons, xLoad, False)
    End Sub

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="bDisableQueryAnalyzerAndSaveButtons"></param>
    ''' <param name="xLoad"></param>
    ''' <param name="bOpenExistingQuery"></param>
    ''' <remarks></remarks>
    Public Sub New(oDataBlock As clDataBlock, bDisableQueryAnalyzerAndSaveButtons As Boolean, xLoad As XDocument, bOpenExistingQuery As Boolean)
        MyBase.New()
        InitializeComponent()

        Me.Initialized = True

        ' Clone the datablock with new UniqueIDs for newly created Tables by ucSqlDesigner
        Me.DataBlock = oDataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)

        'New instance of ucSqlDesigner
        moSqlDesigner = New ucSqlDesigner(Me.DataBlock, Me, xLoad)
        moSqlDesigner.Name = "designer"

        mbDisableQueryAnalyzerAndSaveButtons = bDisableQueryAnalyzerAndSaveButtons

        ' Saveknopf zum Beginn deaktivieren
        btnSave.Enabled = False

        ' Both handlers are attached before any loading, so designer changes or a loaded row
        ' update the save state and the caption from the start.
        AddHandler LoadedDataRowChanged, AddressOf LoadedDataRow_Changed
        AddHandler moSqlDesigner.Change, AddressOf SqlDesigner_Changed

        If bDisableQueryAnalyzerAndSaveButtons = True Then
            btnSave.Visible = False
            btnLoad.Visible = False
            TextBoxSave.IsVisible = False
        Else
            ' With saving allowed the flag is forced on, so the analyzer is created in every case
            ' except disabled buttons combined with bOpenExistingQuery False.
            If bOpenExistingQuery = False Then
                bOpenExistingQuery = True
            End If
        End If

        If bOpenExistingQuery = True Then
            btnLoad.Visible = True
            btnLoad.Image = mimevel.res.Instances.Image("open_16")


            moQueryAnalizer = New ucQueryAnalyzer(oDataBlock)
            moQueryAnalizer.bRestoreOldColumnValuesOnUpdate = False

            btnSave.Image = mimevel.res.Instances.Image("btnFileSave_16")
            btnLoad.Image = mimevel.res.Instances.Image("open_16")

            ' Without fnQueryDesignerShowSql the SQL editor is hidden. With that right but without
            ' fnShowtracer, the editor stays visible but is read-only.
            If Not RightsManager.CheckRight("fnQueryDesignerShowSql", "") Then
                moQueryAnalizer.HideSqlEditor()
            ElseIf Not RightsManager.CheckRight("fnShowtracer", "") Then
                moQueryAnalizer.ctrCodeEditor.ctrCodeEditor.ReadOnly = True
            End If

            ' The analyzer is added hidden behind the designer. NavigatePanels switches visibility
            ' between the two controls rather than adding or removing them.
            moQueryAnalizer.Visible = False
            NavigatorPanel.Controls.Add(moQueryAnalizer)
            moQueryAnalizer.Dock = DockStyle.Fill

            moQueryAnalizer.UpdateColumnsMultilineSetting()

            TextBoxSave.IsVisible = True
            TextBoxSave.ReadOnly = True
        End If


        mbOpenExistingQuery = bOpenExistingQuery

        'Form Icon
        Me.Icon = mimevel.res.Instances.Icon("eAgentur")

        'Initial in Abfragedesigner starten
        btnCancel.Visible = False
        NavigatorPanel.Controls.Add(moSqlDesigner)
        moSqlDesigner.Dock = DockStyle.Fill

    End Sub


    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="oDataExplorer"></param>
    ''' <remarks></remarks>
    Public Sub New(oDataExplorer As ucDataExplorer)
        Me.New(oDataExplorer.DataBlock, False)
    End Sub

#End Region

#Region "public Members"
    Public Shared ReadOnly Property AutoGeneratedMarker As String
        Get
            Return "--GeneratedBySqlDesignerV2"
        End Get
    End Property


    ''' <summary>
    ''' Erzeugter Sql-Statement ausgeben
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SqlResult As String
        Get
			If Not moQueryRow Is Nothing Then
                ' The stored XML is parsed again on every read of this property. A missing Root
                ' element falls through to mstrSqlResult.
                Dim xdoc = XDocument.Parse(moQueryRow.FieldData("90836", Nothing).ValueString())
                Dim root As XElement = xdoc.Element("Root")

                If Not root Is Nothing Then
					If CStr(root.Attribute("Version").Value) = "1" Then
						Return moQueryRow.FieldData("90003", Nothing).ValueString()
					End If
				End If
			End If

			Return mstrSqlResult
		End Get
	End Property

    ''' <summary>
    ''' Erzeugter Sql-Statement und Aliasnamesfelder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property XmlResult As String
        Get
            Return oXmlResult.ToString().Replace(vbCrLf, "")
        End Get
    End Property

    ''' <summary>
    ''' Erzeugter Sql-Statement und Aliasnamesfelder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property XmlResultDocument As XDocument
        Get
            Return oXmlResult
        End Get
    End Property
#End Region

    Private Sub BtnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        isLoading = True
        Dim strUniqueID As String = ""
		Dim oBox As New frmComboBoxBox(DataBlock)
        ' The dialog fills strUniqueID with the chosen row's key. An empty key after confirming
        ' does nothing.
        If oBox.Ask(_T("Abfrage auswählen"), "", "list,90|filter,90801,11", "", strUniqueID, frmComboBoxBox.enComboBoxData.enIsTag, Nothing, frmComboBoxBox.enStyle.enFilterTree, False, "", Nothing) Then
			If Not IsEmpty(strUniqueID) Then
                Try
                    moQueryRow = DataBlock.QueryRow(New clRowIdentifier(strUniqueID, xtbl.RE.Table), False)

                    Dim strBezeichnung As String = moQueryRow.FieldData("90001", Nothing).ValueString
                    Dim data As XDocument = XDocument.Parse(moQueryRow.FieldData("90836", Nothing).ValueString)
                    Dim root As XElement = data.Element("Root")

					' A document without a Root element leaves the form unchanged and also leaves
					' isLoading True.
					If root Is Nothing Then Exit Sub

					' Version 1 definitions cannot be shown in the designer. The designer is
					' disabled and the flag is set before asking, so the analyzer page can still
					' run the stored SQL.
					If CStr(root.Attribute("Version").Value) = "1" Then
						moSqlDesigner.Enabled = False
						mbOldQueryDefinition = True

						' A result of 1000 moves directly to page 1 through the Continue handler,
						' where SqlResult supplies the stored SQL.
						If ShowInfo(_T("Abfrage"), _TF("Die Querydefinition der Abfrage ist veraltet (Version {0}) und kann nicht angezeigt werden. Die hinterlegte Abfrage ist dennoch korrekt. Soll diese angezeigt werden ?", "1"), Nothing, moQueryRow.FieldData("90003", Nothing).ValueString, {_T("Ja"), _T("Nein")}) = 1000 Then
							BtnContinue_Click(btnContinue, New EventArgs())
						End If

					Else
						mbOldQueryDefinition = False
						LoadFromXML(data)
					End If

                    ' Setting the name raises TextChanged, which enables saving again unless
                    ' mbOldQueryDefinition is set.
                    TextBoxSave.Text = strBezeichnung
                    isLoading = False

                Catch ex As Exception
                    ShowError(ex, Nothing, True)
                End Try
            End If
		End If

    End Sub


    ''' <summary>
    ''' LoadFromXML
    ''' </summary>
    ''' <param name="xDocLoad"></param>
    ''' <remarks></remarks>
    Friend Sub LoadFromXML(xDocLoad As XDocument)
        ' The event is raised after the designer has loaded, so LoadedDataRow_Changed reads the
        ' caption from the already assigned moQueryRow.
        moSqlDesigner.LoadFromXml(xDocLoad)

        RaiseEvent LoadedDataRowChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' BtnSave_Click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strFileName As String = TextBoxSave.Text
        ' A non-empty name in the text box skips the prompt. Otherwise the user is asked, and
        ' cancelling or confirming an empty name saves nothing.
        If Not IsEmpty(strFileName) OrElse TextInputBox(Me, _T("Abfrage Name"), _T("Name:"), strFileName, Nothing, Nothing) = DialogResult.OK Then
            If Not String.IsNullOrEmpty(strFileName) Then Save(strFileName)
        End If
    End Sub


    ''' <summary>
    ''' Save
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <remarks></remarks>
    Private Overloads Sub Save(strFileName As String)
        If mbOldQueryDefinition Then
            ShowInfo(_T("Speichern der Abfrage"), _T("Die Querydefinition der Abfrage ist veraltet (Version 1) und kann nicht gespeichert werden."), Nothing, Nothing, Nothing)
            Exit Sub
        End If

        Dim row As clRowData = Nothing
        If Not moQueryRow Is Nothing Then
            ' A row without a name in field 90001 counts as new, so a fresh row is created
            ' instead.
            Dim strID As String = moQueryRow.FieldData("90001", Nothing).ValueString
            If Not IsEmpty(strID) Then
                row = moQueryRow
            End If
        End If

        If row Is Nothing Then
            ' A new row gets a default category when field 90005 is 0, the saved-query type in
            ' 90801, the "Abfragen" value in 90697 and is marked for adding before it is stored.
            row = Me.DataBlock.GetNewRowWithAutocounter(xtbl.RE.Table, Nothing)
            Dim oCategory = row.FieldData("90005", Nothing)
            If oCategory.ValueInteger = 0 Then
                row.SetFieldData("90005", mdReport.enReportCategory.enRC_DistributionList, False)
            End If
            row.SetFieldData("90801", mdReport.enReportType.enRT_SavedQueryDesigner, False)

            row.Status = clRowData.enRowStatus.enPreparedForAdding
            row.SetFieldData("90697", "Abfragen", False)
            Me.moQueryRow = row

            RaiseEvent LoadedDataRowChanged(Me, EventArgs.Empty)
        End If

        row.SetFieldData("90001", strFileName, False)
        ' Field 90836 receives the designer's XML definition and field 90003 the SQL generated
        ' from it, so a reload can rebuild the designer and SqlResult can return the SQL.
        row.SetFieldData("90836", moSqlDesigner.GetAsXDocument().ToString(), False)
        row.SetFieldData("90003", moSqlDesigner.GetAsSql(), False)
		row.Save(Me.DataBlock, Nothing, Nothing)

        ' Saving is disabled and the name is locked until the designer or the name changes again,
        ' which also stops OnFormClosing from asking.
        btnSave.Enabled = False
        TextBoxSave.ReadOnly = True
    End Sub

    Private Sub TextBoxSave_Click(sender As Object, e As EventArgs) Handles TextBoxSave.Click
        ' Resets the background to the default window colour when the user clicks into the name
        ' box.
        TextBoxSave.BackColor = SystemColors.Window
    End Sub

#Region "Button"
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        NavigatePanels(sender)
    End Sub

    Private Sub BtnContinue_Click(sender As Object, e As EventArgs) Handles btnContinue.Click
        NavigatePanels(sender)
    End Sub
#End Region

    Private Sub TextBoxSave_TextChanged(sender As Object, e As EventArgs) Handles TextBoxSave.TextChanged
        EnableSaveButton()
    End Sub

    Private Sub LoadedDataRow_Changed(sender As Object, e As EventArgs)
        ' The caption is strFrmCaption followed by field 90000 of the current row, so moQueryRow
        ' must be set before this event is raised.
        Me.Text = strFrmCaption & " - " & moQueryRow.FieldData("90000", Nothing).ValueString
    End Sub

    Private Sub SqlDesigner_Changed(sender As Object, e As EventArgs)
        EnableSaveButton()
    End Sub

    ''' <summary>
    ''' Enable Save Button
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnableSaveButton()

        If mbOldQueryDefinition Then
            Exit Sub
        End If

        If Not mbDisableQueryAnalyzerAndSaveButtons Then
            btnSave.Enabled = True
            TextBoxSave.ReadOnly = False
        End If
    End Sub

    ''' <summary>
    ''' Panels navigieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Private Sub NavigatePanels(sender As Object)

        'PanelIndex in config der Panels verwalten
        If CType(sender, Button).Name = "btnCancel" Then
            mnPageIndex -= 1
        Else
            mnPageIndex += 1
        End If

        ' VB's Mod keeps the sign, so going back from page 0 gives -1 Mod 3 = -1, which closes the
        ' form, while page 1 plus one gives 2.
        mnPageIndex = mnPageIndex Mod 3

        Select Case mnPageIndex

            Case -1
                Me.Close()
                Return

            Case 0
                'Abfragedesigner
                btnContinue.Text = _T("Abfrage erstellen")

                btnCancel.Visible = False
                moQueryAnalizer.Visible = False
                moSqlDesigner.Visible = True
            Case 1

                Dim test As New clSqlDesigner(DataBlock)
                test.LoadFromXml(moSqlDesigner.GetAsXDocument())

                ' With no tables selected the index is moved back to 0 and the designer stays
                ' visible, because nothing has been switched yet.
                If test.GetSelectedTableList().Count = 0 Then
                    ShowInfo(_T("Abfrage"), _T("Keine Felder ausgewählt. Es können keine Analysen dafür abgefragt werden."), Nothing, Nothing, Nothing)

                    mnPageIndex -= 1
                    Return
                End If

                'Abfragen speichern
                mstrSqlResult = moSqlDesigner.GetAsSql()
                oXmlResult = moSqlDesigner.GetAsXDocument()

                ' When saving is disabled and no existing query is opened, no analyzer exists, so
                ' the dialog returns OK with the captured SQL and XML right away.
                If mbDisableQueryAnalyzerAndSaveButtons AndAlso Not mbOpenExistingQuery Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                    Return
                End If

                'Abfrageanalyze
                btnContinue.Text = _T("Formularentwurf verknüpfen")

                btnCancel.Visible = True
                btnCancel.Text = _T("Abfragedesigner")

                moSqlDesigner.Visible = False
                moQueryAnalizer.Visible = True

                ' The designer's column configuration is processed before it is handed to the
                ' analyzer, and only then are the query and its run started.
                If bApplyColumnConfiguration Then
                    Dim columnConfig = moSqlDesigner.GetColumnConfiguration(False)
                    ucSqlDesignerColumnConfigurator.ProzessColumnConfiguration(columnConfig)
                    moQueryAnalizer.SetColumnConfiguration(columnConfig)
                Else
                    moQueryAnalizer.SetColumnConfiguration(Nothing)
                End If

                ' SqlResult is used rather than mstrSqlResult, so a loaded Version 1 row runs its
                ' stored SQL.
                moQueryAnalizer.SetQuery(SqlResult)
                moQueryAnalizer.RunQuery("")

            Case 2
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
                Return
        End Select

    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        ' The question is skipped when the setting allows discarding, on a Windows shutdown, when
        ' saving is disabled, or for Version 1 definitions.
        If Not Settings.DBProps.DiscardWithoutQuestion.Value Then
            If Me.btnSave.Enabled AndAlso e.CloseReason <> CloseReason.WindowsShutDown AndAlso Not mbDisableQueryAnalyzerAndSaveButtons AndAlso Not mbOldQueryDefinition Then

                Dim messageBoxResult = MessageBox.Show(Me, _T("Sie haben wichtige Informationen geändert. Möchten Sie die Änderungen speichern?"), _T("Abfrage"), MessageBoxButtons.YesNo)

                ' Only the answer No cancels the close. Answering Yes lets the form close, and
                ' this method does not call Save.
                If messageBoxResult = Windows.Forms.DialogResult.No Then
                    e.Cancel = True
                End If
            End If
        End If
    End Sub
End Class
