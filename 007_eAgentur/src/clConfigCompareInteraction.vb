''' <summary>
''' Lets the user compare one configuration element's local XML with either its built-in standard or
''' its stored copy in a GitLab repository, and in server mode merge the two and save the result.
''' Two constructors build the element from raw file names and hashes and create the GitLab client
''' only for CompareToServer with a branch; the third takes a prepared element, list and client.
''' WorkAsync sends the work to CompareToStandardAsync or CompareToServerAsync by the compare type.
''' Each path shows its dialogs through Progress and finishes it. The Shift state offers extra
''' actions: deleting or resetting a field map entry, or forcing the compare view.
''' </summary>
<TableID("98")>
Public Class clConfigCompareInteraction
    Inherits clInteractionTask
    Public Enum enConfigCompareType
        CompareToStandard
        CompareToServer
    End Enum
    Private mlistElements As clBindingListView(Of clConfigurationElement)
    Private moConfigElement As clConfigurationElement
    Private moGit As clGitlabApi
    Private bIsShiftDown As Boolean
    Private enCompareType As enConfigCompareType
    ''' <summary>
    ''' Converts the Long compare type with MakeInt and passes everything on to the Integer
    ''' overload.
    ''' </summary>
    Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier, enCompareType As Long, strFileLocal As String, strFileServer As String, strHashLocal As String, strHashGit As String, strBranch As String, bIsShiftDown As Boolean)
        Me.New(oProgress, ri, mdTypes.MakeInt(enCompareType), strFileLocal, strFileServer, strHashLocal, strHashGit, strBranch, bIsShiftDown)
    End Sub
    Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier, enCompareType As Integer, strFileLocal As String, strFileServer As String, strHashLocal As String, strHashGit As String, strBranch As String, bIsShiftDown As Boolean)
        MyBase.New(oProgress, ri)
        ' An element is built only when a local or server file name is given. With both empty,
        ' moConfigElement stays Nothing and WorkAsync does nothing.
        If IsNotEmpty(strFileLocal) OrElse IsNotEmpty(strFileServer) Then
            moConfigElement = New clConfigurationElement()
            moConfigElement.FileNameLocal = strFileLocal
            moConfigElement.FileNameServer = strFileServer
            moConfigElement.HashLocal = strHashLocal
            moConfigElement.HashGit = strHashGit
        End If

        ' The GitLab client is created only for CompareToServer with a non-empty branch. Its owner
        ' is the configured repository owner, or Settings.UID when that setting is empty.
        If IsNotEmpty(strBranch) AndAlso enCompareType = enConfigCompareType.CompareToServer Then
            Dim mLicenseData = GetLicenseData()
            moGit = New clGitlabApi(mLicenseData.ConfigurationApiUrl, mLicenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), strBranch, "customer")
        End If
        Me.bIsShiftDown = bIsShiftDown
        Me.enCompareType = CType(enCompareType, enConfigCompareType)
    End Sub

    ''' <summary>
    ''' Takes an existing list, element and client. mlistElements is only set here, so only this
    ''' path can remove the element from a list after a delete or reset.
    ''' </summary>
    Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier, listElements As clBindingListView(Of clConfigurationElement), oConfigElement As clConfigurationElement, oGit As clGitlabApi, enCompareType As enConfigCompareType)
        MyBase.New(oProgress, ri)
        moGit = oGit
        mlistElements = listElements
        moConfigElement = oConfigElement
        Me.enCompareType = enCompareType
        ' The Shift state is read when the task is built, not when WorkAsync runs.
        bIsShiftDown = KeyIsDown(Keys.ShiftKey)
    End Sub
    Protected Overrides Function ProgressMax() As Integer
        Return 100
    End Function

    ''' <summary>
    ''' Server mode also needs moGit. Without it, or without an element, an already-true task is
    ''' returned, no dialog is shown and Progress is not finished here.
    ''' </summary>
    Protected Overrides Function WorkAsync() As Task(Of Boolean)
        If moConfigElement IsNot Nothing Then
            If enCompareType = enConfigCompareType.CompareToStandard Then
                Return CompareToStandardAsync(moConfigElement)
            ElseIf enCompareType = enConfigCompareType.CompareToServer AndAlso moGit IsNot Nothing Then
                Return CompareToServerAsync(moConfigElement)
            End If
        End If
        Return Task.Run(Function() As Boolean
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' Builds the key/value options that the compare dialog parts read. forceDiffer is passed as
    ''' the Boolean's text ("True" or "False").
    ''' </summary>
    Private Function GetCompareOptions(strModified As String, strOriginal As String, strModifiedLabel As String, strOriginalLabel As String, strExtension As String, Optional bForceDiffer As Boolean = False) As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))({
            New KeyValuePair(Of String, String)("modified", strModified),
            New KeyValuePair(Of String, String)("modifiedLabel", strModifiedLabel),
            New KeyValuePair(Of String, String)("original", strOriginal),
            New KeyValuePair(Of String, String)("originalLabel", strOriginalLabel),
            New KeyValuePair(Of String, String)("extension", strExtension),
            New KeyValuePair(Of String, String)("forceDiffer", bForceDiffer.ToString())
        })
    End Function

    ''' <summary>
    ''' Wraps the options in a single read-only TextCompare part named "compare"; the caller gets no
    ''' merged text back.
    ''' </summary>
    Private Function GetCompareUserInteraction(strModified As String, strOriginal As String, strModifiedLabel As String, strOriginalLabel As String, strExtension As String, Optional bForceDiffer As Boolean = False) As clUserInteraction
        Dim listOptions = GetCompareOptions(strModified, strOriginal, strModifiedLabel, strOriginalLabel, strExtension, bForceDiffer)

        Return New clUserInteraction() With {.Parts = {New clUserInteraction.clPart("compare") With {.PartType = clUserInteraction.clPart.enInteractionPartType.TextCompare, .Options = listOptions}}}
    End Function

    ''' <summary>
    ''' Returns False when the local row is missing, when the standard cannot be found, or on any
    ''' exception. Returns True after a delete, a reset, a cancel, or a finished compare.
    ''' </summary>
    Public Async Function CompareToStandardAsync(oConfigurationElement As clConfigurationElement) As Task(Of Boolean)
        Try

            Dim oLocalRow = oConfigurationElement.GetLocalRow(DataBlock)
            If oLocalRow Is Nothing Then
                ErrorTitle = _T("Datensatz nicht gefunden")
                Progress.AddError(_T("Datensatz nicht gefunden"))
                Progress.Increment(100)
                Progress.Done(True)
                Return False
            End If
            Dim oStdRow As clRowData = Nothing

            ' Field map entries are found by the file name prefix, and their standard row is
            ' looked up by the local row's key.
            If oConfigurationElement.FileName.StartsWith("ixberen/config/fieldmap/t") Then 'Fieldmap
                oStdRow = DefaultFieldmapEntryRow(oLocalRow.Key)
                ' The field has no standard entry. Without Shift, or when the user answers No, the
                ' task finishes and returns False.
                If oStdRow.Status = clRowData.enRowStatus.enEmpty Then
                    If bIsShiftDown Then
                        Dim oInfoPart As New clUserInteraction.clPart("delete_field") With {.Title = _T("Löschen eines benutzerdefinierten Feldes?"), .Message = _T("Das Feld existiert im Standard nicht und ist nicht von der IxbeRen-Firma.{0}Soll dieses Feld gelöscht werden?"), .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}
                        If Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {oInfoPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}) = System.Windows.Forms.DialogResult.Yes Then
                            ' The field is dropped inside an alter-table transaction on the table
                            ' named in field 00804 of the local row. The list entry is removed
                            ' only if the delete did not throw.
                            Using oTransaction = DataBlock.DataEngine.BeginAlterTable(oLocalRow.FieldData("00804").ValueString)
                                oTransaction.DeleteFieldMapField(oLocalRow.Key)
                                mlistElements?.Remove(oConfigurationElement)
                            End Using

                            Me.SuccessTitle = _T("Benutzerdefiniertes Feld gelöscht")
                            Progress.Increment(100)
                            Progress.Done(True)
                            Return True
                        Else
                            ErrorTitle = _T("Feldmapeinträge nicht standardisiert")
                            Progress.AddError(_T("Die Feldmap Einträge konnten nicht auf Standard gesetzt werden weil sie nicht im Standard existieren."))
                        End If
                    End If
                    Progress.Done(True)
                    Return False
                ElseIf bIsShiftDown Then
                    ' With Shift held, the user is offered a reset of the entry's properties to
                    ' the defaults; the field itself is not deleted.
                    Dim oInfoPart As New clUserInteraction.clPart("set_to_standard") With {.Title = _T("Feldmap Eintrag auf Standard setzten?"), .Message = _T("Das Feld wird in seiner Properties auf den Standard zurückgesetzt darf aber nicht selbst gelöscht werden."), .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion}
                    Dim iResult = Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {oInfoPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})
                    ' Yes resets the field. Cancel ends the task without a compare. Any other
                    ' answer falls through to the compare dialog below.
                    If oInfoPart.BooleanResult = TriState.True Then
                        FieldMap(oStdRow.Key).UpdateWithDefaults(DataBlock.ExecLayer)
                        mlistElements?.Remove(oConfigurationElement)

                        Me.SuccessTitle = _T("Konfiguration auf Standard zurueckgesetzt")
                        Progress.Increment(100)
                        Progress.Done(True)
                        Return True
                    ElseIf iResult = System.Windows.Forms.DialogResult.Cancel Then
                        Me.SuccessTitle = _T("Feldmap Eintrag ist bereits im Standard")
                        Progress.Increment(100)
                        Progress.Terminate()
                        Return True
                    End If
                End If
            Else
                ' For lookup configurations, the first table 79 row in the defaults whose field
                ' 79000 equals the local key becomes the standard. Its owner is changed to
                ' "configuration".
                If oConfigurationElement.FileName.StartsWith(mdConfigurationManagement.LookupBasePath) Then
                    Dim strKey = oLocalRow.Key
                    For Each oStdElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
                        For Each oRow In oStdElement.Rows
                            If oRow.TableID = "79" AndAlso oRow.FieldData("79000").ValueString = strKey Then
                                oStdRow = mdConfigurationManagement.ChangeOwnerInConfigurationRow(oRow, "configuration")
                                Exit For
                            End If
                        Next
                        If oStdRow IsNot Nothing Then Exit For
                    Next
                    If oStdRow Is Nothing Then
                        ErrorTitle = _T("Konnte Standard Fieldmap nicht laden.")
                        Progress.AddError(_T("Konnte Standard nicht laden."))
                        Progress.Done(True)
                        Return False
                    End If
                    ' The standard's sub-rows are cleared and rebuilt only from the default table
                    ' 73 rows whose field 73679 equals the key. Every Boolean field missing from
                    ' these rows is set to False before they are rendered as XML.
                    oStdRow.SubRows.Clear()
                    For Each oField In oStdRow.Table.Fields.Where(Function(oTestField) oTestField.FieldType = enFieldType.enBool)
                        If Not oStdRow.ContainsField(oField) Then oStdRow.SetFieldData(oField, False)
                    Next
                    ' The defaults are loaded a second time here. The sub-rows are added in the
                    ' order they appear in those defaults.
                    For Each oStdElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
                        For Each oRow In oStdElement.Rows
                            If oRow.TableID = "73" AndAlso oRow.FieldData("73679").ValueString = strKey Then
                                For Each oField In oRow.Table.Fields.Where(Function(oTestField) oTestField.FieldType = enFieldType.enBool)
                                    If Not oRow.ContainsField(oField) Then oRow.SetFieldData(oField, False)
                                Next
                                oStdRow.SubRows.Add(mdConfigurationManagement.ChangeOwnerInConfigurationRow(oRow, "configuration"))
                            End If
                        Next
                    Next
                End If
            End If

            ' Local XML is shown as the modified side and the standard as the original. The dialog
            ' result is not used, and success is reported once it closes.
            Dim oAction = Await Progress.ShowUserActionAsync(GetCompareUserInteraction(oConfigurationElement.GetLocalXML(Nothing), oStdRow.ToConfigXML(), _T("Lokal"), _T("Standard"), "xml"))
            Me.SuccessTitle = _T("Konfiguration auf Standard zurueckgesetzt")
            Progress.Increment(100)
            Progress.Done(True)
            Return True
        Catch ex As Exception
            ErrorTitle = _T("Fehler beim Standardisieren der Konfiguration")
            Progress.AddError(_T("Fehler beim Lesen der Konfigurationsdatei auf dem Server."))
            Progress.Increment(100)
            Progress.Done(True)
            LogException("clConfigCompareInteraction - CompareToStandard", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Errors are only reported through Progress; this function always returns True.
    ''' </summary>
    Public Async Function CompareToServerAsync(oConfigurationElement As clConfigurationElement) As Task(Of Boolean)
        Dim strXMLLocal As String = oConfigurationElement.GetLocalXML(DataBlock)
        Dim strXMLGit As String = String.Empty
        ' The server copy is fetched by its blob hash only when HashGit is set; otherwise the
        ' server text stays empty.
        If Not String.IsNullOrEmpty(oConfigurationElement.HashGit) Then
            strXMLGit = System.Text.Encoding.UTF8.GetString(moGit.GetFile(oConfigurationElement.HashGit))
        End If

        Dim strModifiedLabel As String = _T("lokal")
        Dim strOriginalLabel As String = _T("Server")
        Dim strResult As String
        ' When either side is empty, a merge makes no sense, so only a plain compare is shown.
        ' Shift sets forceDiffer.
        If IsEmpty(strXMLLocal) OrElse IsEmpty(strXMLGit) Then
            Await Progress.ShowUserActionAsync(GetCompareUserInteraction(strXMLLocal, strXMLGit, strModifiedLabel, strOriginalLabel, "xml", bIsShiftDown))
        Else
            Try
                strResult = Await GetMergeCompareAsync(strXMLLocal, strXMLGit, strModifiedLabel, strOriginalLabel, "xml")
                SuccessTitle = _T("")
                ' Nothing is saved when the user cancels the merge (empty result) or keeps the
                ' local text unchanged.
                If Not strXMLLocal.Equals(strResult) AndAlso IsNotEmpty(strResult) Then

                    ' The old server hash and file name are kept only when a server file name
                    ' exists; otherwise both are restored as empty strings in Finally.
                    Dim strOldHashGit As String = ""
                    Dim strOldFilenameServer As String = ""
                    Dim strNewHash = ""
                    If IsNotEmpty(oConfigurationElement.FileNameServer) Then
                        strOldHashGit = oConfigurationElement.HashGit
                        strOldFilenameServer = oConfigurationElement.FileNameServer
                    End If

                    Try
                        Dim oRows As New clRowObjectsBulk()
                        Dim lstConfigRows = GetRowsFromXML(strResult, True)
                        ' One row gives a file name from that row. Several rows give one from the
                        ' list and the first row's owner.
                        oConfigurationElement.FileNameServer = If(lstConfigRows.Count = 1, GetFileName(lstConfigRows.First, ""), GetFileName(lstConfigRows, lstConfigRows.First().Owner, New clRowIdentifier(), ""))
                        ' CRLF is turned into LF before hashing, so for example "a\r\nb" and
                        ' "a\nb" give the same hash.
                        strNewHash = clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(strResult.Replace(vbCrLf, vbLf)))
                        oConfigurationElement.HashGit = strNewHash
                        ' A separate progress callback with one step is passed to the save and
                        ' disposed right after, so the save does not report to this task's
                        ' Progress.
                        Using oCrossLayerCallback As New clProgressCallback(1)
                            Await SaveConfigXMLToDataBaseAsync(DataBlock, moGit, strResult, oRows, oConfigurationElement, oCrossLayerCallback)
                        End Using
                        ' The save fills oRows, and they are written to the database only after it
                        ' returns.
                        oRows.Save(DataBlock)
                        ' After a successful save, the local hash and file name take the merged
                        ' values. HashGit and FileNameServer are then put back in Finally, whether
                        ' or not the save succeeded.
                        oConfigurationElement.HashLocal = strNewHash
                        oConfigurationElement.FileNameLocal = oConfigurationElement.FileNameServer
                    Catch ex As Exception
                        ErrorTitle = _T("Fehler beim merge")
                        Progress.AddError(_T("Fehler beim mergen"))
                        LogException("clConfigCompareInteraction - CompareToServer", ex)
                    Finally
                        oConfigurationElement.HashGit = strOldHashGit
                        oConfigurationElement.FileNameServer = strOldFilenameServer
                    End Try
                End If
            Catch ex As Exception
                ErrorTitle = _T("Fehler beim merge")
                Progress.AddError(_T("Fehler beim mergen"))
                LogException("clConfigCompareInteraction - CompareToServer", ex)
            End Try
        End If
        Progress.Increment(100)
        Progress.Done(True)
        Return True
    End Function

    ''' <summary>
    ''' Shows an editable TextCompareMerge dialog. Cancel returns an empty string; any other result
    ''' returns the text in the part's Result.
    ''' </summary>
    Private Async Function GetMergeCompareAsync(strModified As String, strOriginal As String, strModifiedLabel As String, strOriginalLabel As String, strExtension As String) As Task(Of String)
        Dim listOptions = GetCompareOptions(strModified, strOriginal, strModifiedLabel, strOriginalLabel, strExtension)
        Dim mergeCompare As New clUserInteraction.clPart("merge_compare")
        mergeCompare.PartType = clUserInteraction.clPart.enInteractionPartType.TextCompareMerge
        mergeCompare.Options = listOptions

        If Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {mergeCompare}}) = System.Windows.Forms.DialogResult.Cancel Then
            Return ""
        End If
        Return mergeCompare.Result
    End Function
End Class
