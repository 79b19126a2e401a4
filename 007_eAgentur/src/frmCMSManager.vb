' Manages the content entries attached to one record and shows the file behind the selected entry.
' Fill scopes the entry grid to the record's table, key and owner and keeps a copy of that
' identifier, which later new rows use to link back. The constructor loads the user's language
' list and the required entry keys per record type once. After any change to the entries' key or
' language, a key-to-languages map is rebuilt from the grid rows and compared against those lists
' to fill two grids: required keys with no entry, and keys lacking some languages. Clicking a row
' in either grid adds a new entry for that key.
Imports System.IO

Public Class frmCMSManager
    Inherits frmDataPaneForm

    Private Enum Types
        Produkt
        Gesellschaft
    End Enum

    ''' <summary>
    ''' Entry key to the languages found on its rows. A key with no language rows still has an empty
    ''' list, so it counts as present for the missing-keys check.
    ''' </summary>
    Private mcolKeyLang As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Language codes for the current user, filled once by FetchLanguages. Each key's languages are
    ''' checked against this list.
    ''' </summary>
    Private marrLanguages As String() = {}
    ''' <summary>
    ''' Record type code to required entry keys; the empty code holds the fallback list.
    ''' </summary>
    Private mdictKeys As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Copy of the identifier passed to Fill. New rows take their link fields from it, and it
    ''' selects the required-key list.
    ''' </summary>
    Private moFillBasis As clRowIdentifier
    ''' <summary>
    ''' Last path given to the viewer, so reselecting the same entry does not reload the file.
    ''' </summary>
    Private mstrLastCMSPath As String = String.Empty

    Public Sub New(ByVal DataExplorer As ucDataExplorer)
        MyBase.New(DataExplorer)
        InitializeComponent()
        ' Both lookups run once per form and query through DataBlock, so they follow the base
        ' constructor.
        Initialized = True
        FetchLanguages()
        FetchRequiredFilesKeys()
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        If oIdentifier Is Nothing Then Exit Sub

        mdCMSEntries.ShowWholeTable = True
        mdCMSEntries.AllowAddnew = True
        mdCMSEntries.AllowDelete = True
        mdCMSEntries.Mode = ucMasterDetail.enMasterDetailMode.enGrid
        mdCMSEntries.TableID = "9S"
        ' The extra column is listed only when the field map knows it, so the form also works
        ' where the field does not exist.
        If mdGlobals.FieldMap.ContainsKey("9S806") Then
            mdCMSEntries.ListFields = String.Join(",", {"9S800", "9S806", "9S606", "9S801"})
        Else
            mdCMSEntries.ListFields = String.Join(",", {"9S800", "9S606", "9S801"})
        End If
        mdCMSEntries.CustomForm = "ContentSystem_Detail"

        AddHandler mdCMSEntries.RowDeleted, AddressOf cmsEntriesCMS_AfterDelete
        AddHandler mdCMSEntries.SelectionChanged, AddressOf CMSEntries_SelectionChanged
        AddHandler mdCMSEntries.EA_Changed, AddressOf cmsEntries_EA_Changed
        AddHandler mdCMSEntries.RowAdded, AddressOf cmsEntries_RowAdded

        AddHandler mdCMSEntries.SelectionChanged, Sub(sender As Object)
                                                  End Sub
        RegisterEvents(mdCMSEntries)

        ' Stored before the entries load, because the add handlers and the missing-key lookup read
        ' it.
        moFillBasis = oIdentifier.Clone
        GetCMSEntries(oIdentifier)
        ' Runs after GetCMSEntries because InitMapKeyLang reads the rows that were just loaded.
        UpdateMissingFilesAndLanguages()
    End Sub

    ''' <summary>
    ''' Normalizes the path and skips the load when it matches the last one. Local files load
    ''' directly. Other storage is copied to a temporary file that is released when the Using block
    ''' ends. A missing file or any error clears the viewer. A missing path is still remembered, so
    ''' selecting it again does not check storage a second time.
    ''' </summary>
    Public Sub LoadFileToViewer(ByVal strPath As String)
        strPath = mdTools.FixPath(strPath)

        If Not String.Equals(strPath, mstrLastCMSPath) Then
            Try
                If clArchiveStorage.Exists(strPath) Then
                    If clArchiveStorage.IsLocalFilesystem(strPath) Then
                        fileViewer.LoadFile(strPath)
                    Else
                        Using oTF = clArchiveStorage.GetStorageSpec(strPath).AsFile
                            fileViewer.LoadFile(oTF.Path)
                        End Using
                    End If
                Else
                    ClearFileViewer()
                End If
                mstrLastCMSPath = strPath

            Catch ex As Exception
                ClearFileViewer()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resetting the remembered path lets the next load of any path go ahead, including the one
    ''' that failed.
    ''' </summary>
    Public Sub ClearFileViewer()
        fileViewer.Clear()
        mstrLastCMSPath = String.Empty
    End Sub

    Private Sub GwMissingFiles_CellClick(sender As Object, e As EventArgs) Handles gwMissingFiles.CellClick
        If gwMissingFiles.SelectedRow IsNot Nothing Then
            ' Both result tables put the key in their first column, so either grid passes the key
            ' it shows.
            CreateNewCMSEntry(gwMissingFiles.SelectedRow.Cells(0).Value.ToString)
        End If
    End Sub

    Private Sub GwGetMissingLanguages_CellClick(sender As Object, e As EventArgs) Handles gwMissingLanguages.CellClick
        If gwMissingLanguages.SelectedRow IsNot Nothing Then
            ' The new entry gets only the key; its language is still empty, so the key stays
            ' listed until a language is set.
            CreateNewCMSEntry(gwMissingLanguages.SelectedRow.Cells(0).Value.ToString)
        End If
    End Sub

    Private Sub UpdateMissingFilesAndLanguages()
        InitMapKeyLang()
        gwMissingFiles.DataSource = GetMissingFilesDataSource()
        gwMissingFiles.ClearSelection()
        gwMissingLanguages.DataSource = GetMissingLanguagesDataSource()
        gwMissingLanguages.ClearSelection()
    End Sub

    Private Sub GetCMSEntries(identifier As clRowIdentifier)
        ' Restricts the grid to rows whose three link fields equal the identifier's TableID, Key
        ' and Owner, combined with AND.
        Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oFilter.AddSimplePart("9S805", identifier.TableID)
        oFilter.AddSimplePart("9S803", identifier.Key)
        oFilter.AddSimplePart("9S804", identifier.Owner)
        mdCMSEntries.WhereFilter = oFilter
        mdCMSEntries.Fill(clDataBlock.enFillMode.enFillAll, identifier)
    End Sub

    'not the best way!
    Private Function GetCMSPathFromRowBySequence(ByVal strSequence As String) As String
        ' Looks for one FI row with the given sequence whose 7Q809 flag is False and returns its
        ' 7Q801 value. If none is found, it searches the active row's loaded 7Q sub-rows for the
        ' same sequence. A match with an empty value gives "", and no match at all gives Nothing.
        Dim oFI = New clSQLQueryNew(eAgentur.xtbl.FI.Table)
        oFI.Where.AddSimplePart("7Q809", False)
        oFI.Where.AddSimplePart("7Q813", strSequence)
        oFI.MaxRecords = 1
        Dim oFIRowData As clRowData = oFI.GetFirstRowData(DataBlock)
        If oFIRowData Is Nothing Then
            For Each oRowDataList In mdCMSEntries.ActiveRow.SubData.Values
                For Each oRowData In DirectCast(oRowDataList, ucMultiRowControl.clMasterDetailRowList)
                    If oRowData.TableID = "7Q" Then
                        If oRowData.FieldData("7Q813").ValueString = strSequence Then
                            Return If(oRowData.FieldData("7Q801").Value Is Nothing, "", oRowData.FieldData("7Q801").Value.ToString)
                        End If
                    End If
                Next
            Next
        End If
        Return If(oFIRowData IsNot Nothing, If(oFIRowData.FieldData("7Q801").Value Is Nothing, "", oFIRowData.FieldData("7Q801").Value.ToString), Nothing)
    End Function

    Private Sub CreateNewCMSEntry(ByVal CMSKey As String)
        ' The row gets its counter from DataBlock. It is marked as prepared for adding, so the
        ' grid treats it as new rather than loaded.
        Dim oRowData = DataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.CS.Table)
        oRowData.SetFieldData("9S800", CMSKey)
        If mdGlobals.FieldMap.ContainsKey("9S806") Then
            ' True only when the key is in the required list for the current record type.
            oRowData.SetFieldData("9S806", GetRequiredKeysForType.Contains(CMSKey))
        End If
        oRowData.SetFieldData("9S804", mdGlobals.Settings.UID)
        oRowData.SetFieldData("9S803", moFillBasis.Key)
        oRowData.SetFieldData("9S805", moFillBasis.TableID)
        Dim newRowMaster = New ucMultiRowControl.clMasterDetailRow(oRowData)
        newRowMaster.Status = clRowData.enRowStatus.enPreparedForAdding
        newRowMaster.Action = mdPublicEnums.enRowAction.enAdded
        mdCMSEntries.AddRow(newRowMaster)
    End Sub

    Private Sub FetchLanguages()
        Dim query = New clSQLQueryNew(eAgentur.xtbl.SR.Table)
        query.Fields.Add("06000")
        query.Where.AddSimplePart("06999", mdGlobals.Settings.UID)
        Dim languages As List(Of clRowData) = query.GetRowDataList(DataBlock)
        Dim langList = New List(Of String)
        For i As Integer = 0 To languages.Count - 1
            langList.Add(languages.Item(i).FieldData("06000").Value.ToString)
        Next
        marrLanguages = langList.ToArray
    End Sub

    Private Sub FetchRequiredFilesKeys()
        ' put all needed CMS-Keys here
        ' "" Produkt or Gesellschaft
        ' 2A Gesellschaft
        ' 21 Produkt
        ' 29 Produkt
        Try
            ' The empty code is added first in the loop, so GetRequiredKeysForType can always fall
            ' back to it.
            mdictKeys.Clear()
            Dim arrWERKart() As String = {"", "2A", "21", "29"}
            For Each strWERKart As String In arrWERKart
                mdictKeys.Add(strWERKart, New List(Of String))
                Dim query = New clSQLQueryNew(eAgentur.xtbl.CK.Table)
                query.Fields.Add("9R800")
                query.Distinct = True
                If mdTools.IsEmpty(strWERKart) Then
                    ' The empty code matches rows whose 9R802 is empty or null, not rows equal to
                    ' "".
                    query.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("9R802"))
                Else
                    query.Where.AddSimplePart("9R802", strWERKart)
                End If
                ' Both date fields must be today or earlier, or null, for a key to count.
                query.Where.AddSimplePart("9R804", Date.Today, mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull)
                query.Where.AddSimplePart("9R805", Date.Today, mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull)
                Dim ocontent As Object(,) = DataBlock.GetDataEngine.GetListFromQuery(query)
                If ocontent IsNot Nothing Then
                    ' For Each walks every cell of the 2-D result, so all values from the query
                    ' end up in the list.
                    For Each value As Object In ocontent
                        mdictKeys.Item(strWERKart).Add(mdTypes.MakeText(value))
                    Next
                End If
            Next
        Catch ex As Exception
            ' Errors are only logged; keys gathered before the failure stay in the dictionary.
            mdLogger.LogException("frmCMSManager.FetchRequiredFilesKeys", ex)
        End Try
    End Sub

    Private Function GetRequiredKeysForType() As String()
        ' Example: TableID "21" uses the list for "21"; an unknown TableID such as "XY" uses the
        ' list for "".
        If moFillBasis IsNot Nothing AndAlso mdictKeys.ContainsKey(moFillBasis.TableID) Then
            Return mdictKeys.Item(moFillBasis.TableID).ToArray
        Else
            Return mdictKeys.Item("").ToArray
        End If
    End Function

    Public Function GetMissingFilesDataSource() As DataTable
        Dim tblresult As New DataTable
        tblresult.Columns.Add("CMS Key")
        Dim arrKeys() As String = GetRequiredKeysForType()
        ' Example: required keys {A, B} and entries only for A give one row, B.
        For i As Integer = 0 To arrKeys.Length - 1
            If Not mcolKeyLang.ContainsKey(arrKeys(i)) Then tblresult.Rows.Add(arrKeys(i))
        Next
        Return tblresult
    End Function

    Public Function GetMissingLanguagesDataSource() As DataTable
        Dim tblresult As New DataTable
        tblresult.Columns.Add("CMS Key")
        tblresult.Columns.Add("Fehlende Sprachen")
        For Each kvp In mcolKeyLang
            ' Example: languages {de, fr, it} and key A with only de gives the row A, "fr,it".
            ' Keys that have every language are left out.
            Dim strMissingLanguages = String.Join(",", Array.FindAll(marrLanguages, Function(strLang As String) Not kvp.Value.Contains(strLang)))
            If strMissingLanguages.Length > 0 Then
                tblresult.Rows.Add(kvp.Key, strMissingLanguages)
            End If
        Next
        Return tblresult
    End Function

    Private Sub InitMapKeyLang()
        ' Rebuilt from scratch on every update, so deleted or edited rows do not leave stale keys
        ' behind.
        mcolKeyLang.Clear()
        For Each [oR] As KeyValuePair(Of clRowIdentifier, ucMultiRowControl.clMasterDetailRow) In mdCMSEntries.Rows
            If [oR].Value.ContainsField("9S800") AndAlso ([oR].Value.FieldData("9S800").Value IsNot Nothing) Then
                Dim strKey = [oR].Value.FieldData("9S800").Value.ToString
                Dim strLanguage = If([oR].Value.ContainsField("9S606") AndAlso ([oR].Value.FieldData("9S606").Value IsNot Nothing), [oR].Value.FieldData("9S606").Value.ToString, Nothing)
                If Not mcolKeyLang.ContainsKey(strKey) Then mcolKeyLang.AddOrSet(strKey, New List(Of String))
                ' Empty or null languages are not added, but the key is still registered on the
                ' line above.
                If strLanguage IsNot Nothing AndAlso strLanguage.Length > 0 Then mcolKeyLang.Item(strKey).Add(strLanguage)
            End If

        Next
    End Sub

    Private Sub cmsEntriesCMS_AfterDelete(oRowData As ucMultiRowControl.clMasterDetailRow)
        UpdateMissingFilesAndLanguages()
    End Sub

    Private Sub CMSEntries_SelectionChanged(oMD As Object)
        ' The file reference field holds a sequence number that GetCMSPathFromRowBySequence turns
        ' into a storage path.
        If mdCMSEntries.ActiveRow IsNot Nothing AndAlso mdCMSEntries.ActiveRow.FieldData("9S67Q").Value IsNot Nothing Then
            LoadFileToViewer(mdTools.FixPath(GetCMSPathFromRowBySequence(mdCMSEntries.ActiveRow.FieldData("9S67Q").Value.ToString)))
        Else
            ClearFileViewer()
        End If
    End Sub

    Private Sub cmsEntries_EA_Changed(oMD As Object, oFD As clRowData.clFieldData)
        If oFD.FieldID = "9S67Q" Then
            If oFD.Value IsNot Nothing Then
                LoadFileToViewer(mdTools.FixPath(GetCMSPathFromRowBySequence(oFD.Value.ToString)))
            Else
                ClearFileViewer()
            End If
        End If
        ' Only changes to the key or the language affect the two result grids, so other field
        ' edits do not rebuild them.
        If oFD.FieldID = "9S800" OrElse oFD.FieldID = "9S606" Then
            UpdateMissingFilesAndLanguages()
        End If
    End Sub

    Private Sub cmsEntries_RowAdded(oRowData As ucMultiRowControl.clMasterDetailRow)
        ' Links a row added through the grid to the record passed to Fill, using the same three
        ' fields that GetCMSEntries filters on.
        oRowData.SetFieldData("9S804", moFillBasis.Owner)
        oRowData.SetFieldData("9S803", moFillBasis.Key)
        oRowData.SetFieldData("9S805", moFillBasis.TableID)
        mdCMSEntries.DisplayRow(oRowData)
        UpdateMissingFilesAndLanguages()
    End Sub

End Class
