''' <summary>
''' Implements IImportPersonData by letting the user pick an existing address in frmSearch instead
''' of importing one. The choice becomes a new row whose field "&lt;table&gt;6B0" holds the selected
''' address key. ShowDialog must run before CrmFindConflictingRecordWithAddressInTable, because it
''' stores the DataBlock that the query uses.
''' </summary>
Public Class clSelectExistingAddressRecord
    Implements IImportPersonData

    Public Shared ReadOnly SupportedTargetTables As String() = New String() {"10", "50", "13"}

    Private ReadOnly Property IImportPersonData_SupportedTargetTables As String() Implements IImportPersonData.SupportedTargetTables
        Get
            Return SupportedTargetTables
        End Get
    End Property

    Private mstrTableID As String
    Private moImportedData As New clRowData
    Private mridSelectedPerson As clRowIdentifier
    Private moDataBlock As clDataBlock

    Public Function ShowDialog(ByVal oDataBlock As clDataBlock, ByVal strTableID As String, ByVal oParent As mdGlobals.clFormWrapper) As DialogResult Implements eAgentur.IImportPersonData.ShowDialog
        moDataBlock = oDataBlock
        mstrTableID = strTableID

        ' A cancelled search yields Nothing, which leaves ImportedData Nothing while the result is
        ' still OK, so callers must check ImportedData.
        mridSelectedPerson = frmSearch.SearchAddressWithAddNew(oParent, oDataBlock, _T("", Nothing), Nothing, False, False)
        If Not mridSelectedPerson Is Nothing Then
            moImportedData.Status = clRowData.enRowStatus.enPreparedForAdding
            ' The field ID is composed from the target table, so table "10" gets field "106B0".
            moImportedData.SetFieldData(New clRowData.clFieldData(mstrTableID + "6B0", mridSelectedPerson.Key))
        Else
            moImportedData = Nothing
        End If

        Return DialogResult.OK
    End Function

    Public ReadOnly Property ImportedData As eAgentur.clRowData Implements eAgentur.IImportPersonData.ImportedData
        Get
            Return moImportedData
        End Get
    End Property

    ''' <summary>
    ''' No commit takes place, and False is always returned.
    ''' </summary>
    Public Function CommitImportFromCRM(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier) As Boolean Implements eAgentur.IImportPersonData.CommitImportFromCRM
        ' Do nothing
        Return False
    End Function

    Public Function CrmFindConflictingRecordWithAddressInTable(ByVal strTableID As String, ByVal strAddrId As String) As clRowIdentifier Implements eAgentur.IImportPersonData.CrmFindConflictingRecordWithAddressInTable

        Dim oMap As mdFieldmap.TableMap.Entry = TableMap(strTableID)
        ' Looks for a row in the table's SQL table whose 6B0 column equals strAddrId, returning
        ' its key field.
        Dim strNr As String = MakeText(moDataBlock.ExecLayer.ExecuteScalar(String.Format(DBLayer.SQL_FIND_CONFLICTING_RECORD, oMap.KeyField.GetSQL, oMap.SQLTableName, oMap.FieldMap(strTableID & "6B0").GetSQL), _
                                                                                            {DBLayer.NewParameter("@id", strAddrId)}, -1, True))
        ' An empty result means no conflict; otherwise the key is wrapped with the table's default
        ' owner.
        If MakeText(strNr) <> "" Then
            Return New clRowIdentifier(strNr, oMap.DefaultOwner(), oMap)
        Else
            Return Nothing
        End If

    End Function

End Class
