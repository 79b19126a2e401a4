' Downloads a zipped module index, lists the modules it describes in a grid, and installs a
' selected module by importing its XML rows into the form's data block. The download handler
' unzips the archive, reads index.xml, and for each module element collects the UTF-8 text of
' every archive entry under that module's path, storing that list in the new grid row's Tag. The
' install handler reads the Tag back, parses each XML text into rows, and either hands them to a
' process import or adds each row not yet present. It then appends the module name to the
' installed-modules setting.
Imports System.ComponentModel
Imports System.Xml

Public Class frmSoftwareModulePackages
    Inherits frmManagedForm



    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialized = True
    End Sub

    ''' <summary>
    ''' Relative archive path that cmdDownloadList_Click appends to the update server's base
    ''' address.
    ''' </summary>
    Dim mstrBaseReportsURL As String = "modules/index.zip"
    Dim moDownloadedRow As clRowData = Nothing

    ''' <summary>
    ''' Shows the form modally through ShowDialogWithPos; a finished install closes it with OK and
    ''' the cancel button closes it with Cancel.
    ''' </summary>
    Public Function ShowInputBox() As DialogResult


        Return Me.ShowDialogWithPos()

    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)

        Me.SetTitle(mdGlobals._T(""))

        ' Install starts disabled; dgvPackages_SelectionChanged enables it once a grid row is
        ' selected.
        Me.btnInstall.Enabled = False


    End Sub

    Private Sub cmdDownloadList_Click(sender As Object, e As EventArgs) Handles cmdDownloadList.Click

        Try

            ' Clearing first makes a repeated download replace the list rather than extend it; in
            ' the handler shown, the button is re-enabled only when index.xml is missing.
            Me.dgvPackages.Rows.Clear()
            Me.cmdDownloadList.Enabled = False

            Dim oWebClient = mdEService.CreateWebClient()


            Dim sReportsURL = $"https://updates.vendor.example/update/{mstrBaseReportsURL}"


            Dim downloadData = oWebClient.DownloadData(sReportsURL)

            Dim dicIndexes = mdZipUnZip.GetZipContents(New System.IO.MemoryStream(downloadData))

            ' Without index.xml the error lists every archive entry name, one per line.
            If Not dicIndexes.ContainsKey("index.xml") Then
                mdtools.ShowError(Nothing, mdGlobals._T(""), mdGlobals._TF("Inhalt{0}", {String.Join(vbNewLine, dicIndexes.Keys)}))
                Me.cmdDownloadList.Enabled = True
                Return
            End If

            Dim oXmlDoc As New System.Xml.XmlDocument()
            oXmlDoc.Load(New System.IO.MemoryStream(dicIndexes("index.xml")))

            ' Only child elements named module produce grid rows.
            For Each oChildElement As XmlElement In oXmlDoc.DocumentElement.ChildNodes
                If oChildElement.Name = "module" Then
                    moModulesXmls = New Dictionary(Of String, List(Of String))
                    Dim strModulePath = oChildElement.Attributes("path").Value
                    moModulesXmls.Add(strModulePath, New List(Of String))

                    For Each strModuleFile In dicIndexes.Keys
                        ' The trailing backslash keeps prefixes apart: for path "abc", entry
                        ' "abc\x.xml" matches but "abcd\x.xml" does not.
                        If strModuleFile.StartsWith(strModulePath & "\") Then
                            moModulesXmls(strModulePath).Add(System.Text.Encoding.UTF8.GetString(dicIndexes(strModuleFile)))
                        End If
                    Next
                    Dim strModuleName = oChildElement.Attributes("path").Value
                    ' Coalesce of the name attribute with the path gives the display name; the
                    ' installed flag is a substring test against the InstalledModules string.
                    Me.AddModuleRow(moModulesXmls(strModulePath), mdTools.Coalesce(oChildElement.Attributes("name").Value, strModuleName), oChildElement.Attributes("description").Value, strModuleName, mdGlobals.Settings.DBProps.InstalledModules.StringValue.Contains(strModulePath))
                End If
            Next

        Catch ex As Exception
            ' A network, zip, XML or missing-attribute failure ends the loop here, so the grid may
            ' hold only part of the modules.
            mdtools.ShowError(ex)
        End Try
    End Sub
    Dim moModulesXmls As Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Cell values go in the order name, description, installed flag, path; the Tag keeps the XML
    ''' texts that btnInstall_Click reads back.
    ''' </summary>
    Public Sub AddModuleRow(xmls As List(Of String), strName As String, strDescription As String, strPath As String, bInstalled As Boolean)
        Dim o = New DataGridViewRow()
        o.CreateCells(Me.dgvPackages, strName, strDescription, bInstalled, strPath)
        o.Tag = xmls
        Me.dgvPackages.Rows.Add(o)

    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click

        ' Depends on the install button being enabled only while a row is selected.
        Dim oSelectedRow = Me.dgvPackages.SelectedRows(0)
        Dim oXmls As List(Of String) = CType(oSelectedRow.Tag, List(Of String))

        Dim strModuleName = mdTypes.MakeText(oSelectedRow.Cells(dgcolModuleName.Index).Value)

        ' Uses the same substring test as the download list; an already-installed module stops
        ' here with a hint.
        If mdGlobals.Settings.DBProps.InstalledModules.StringValue.Contains(strModuleName) Then
            mdTools.ShowHint(New mdGlobals.clFormWrapper.clWinformsParentForm(Me), mdGlobals._TF("Das Modul ""{0}"" kann nicht installiert werden, da es bereits installiert ist.", {strModuleName}))
            Return
        End If
        For Each strXml In oXmls

            Dim moRowData() As clRowData

            ' A text starting with <row> yields one row, one starting with <rowset> yields a list,
            ' and any other start throws.
            If strXml.StartsWith("<row>") Then
                ReDim moRowData(0)
                moRowData(0) = New clRowData()
                moRowData(0).FromOldGermanXML(strXml)
            ElseIf strXml.StartsWith("<rowset>") Then
                moRowData = clRowData.RowListFromValidXML(strXml).ToArray
            Else
                Throw New mimevel.common.Exceptions.MimevelException("invalid format")
            End If

            ' When the first row's TableID is "A0", the whole batch goes to
            ' clProcess.ImportProcess; otherwise the rows are added one by one.
            If moRowData.Length > 0 AndAlso moRowData(0).TableID = "A0" Then
                clProcess.ImportProcess(Me.DataBlock, moRowData)

            Else
                For Each oRow In moRowData
                    ' Auto-counter keys are replaced with a fresh value from the table's counter
                    ' before the existence check.
                    If oRow.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP Then
                        oRow.Key = oRow.Table.GetCounterValue(Me.DataBlock)
                    End If
                    oRow.Owner = oRow.Table.DefaultOwner
                    ' Rows whose identifier already exists are skipped, so a re-import adds
                    ' nothing for them; new rows get created and modified stamps with the current
                    ' time and user.
                    If Not Me.DataBlock.DataEngine.CheckIDExists(oRow.Identifier) Then
                        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                        oRow.SetFieldData(oRow.Table.CreatedField, Date.Now)
                        oRow.SetFieldData(oRow.Table.CreatedUserField, mdGlobals.User.UserID)
                        oRow.SetFieldData(oRow.Table.ModifiedField, Date.Now)
                        oRow.SetFieldData(oRow.Table.ModifiedUserField, mdGlobals.User.UserID)

                        clDataEngine.AddNewData(Me.DataBlock, oRow)
                        ' For a table "90" row with a non-empty field 90697, a row in the RG table
                        ' keyed by that value is created if missing, with field 97000 set to the
                        ' same value.
                        If oRow.TableID = "90" Then
                            If mdTools.IsNotEmpty(oRow.FieldData("90697").ValueString) Then
                                Dim oBlocknummerRow As New clRowIdentifier(oRow.FieldData("90697").ValueString, eAgentur.xtbl.RG.Table)
                                If Not Me.DataBlock.DataEngine.CheckIDExists(oBlocknummerRow) Then
                                    Dim oBnrRow = Me.DataBlock.DataEngine.PrepareAddnew(Me.DataBlock, oBlocknummerRow)
                                    oBnrRow.SetFieldData("97000", oRow.FieldData("90697").ValueString, False)
                                    oBnrRow.Save(Me.DataBlock)
                                End If
                            End If

                        End If
                    End If
                Next

            End If
        Next

        ' The module is recorded as installed only after every XML text has been imported.
        mdGlobals.Settings.DBProps.InstalledModules.StringValue &= strModuleName
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub dgvPackages_SelectionChanged(sender As Object, e As EventArgs) Handles dgvPackages.SelectionChanged
        ' Keeps install enabled exactly while at least one row is selected.
        Me.btnInstall.Enabled = Me.dgvPackages.SelectedRows.Count > 0
    End Sub
End Class
