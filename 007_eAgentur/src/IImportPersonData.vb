Friend Interface IImportPersonData
    ReadOnly Property ImportedData As clRowData
    ReadOnly Property SupportedTargetTables As String()
    Function ShowDialog(oDataBlock As clDataBlock, strTableID As String, parent As clFormWrapper) As DialogResult

    'Die gesampelten Daten kann das Master-Fenster in ein passendes Ziel exportieren
    Function CommitImportFromCRM(oDataBlock As clDataBlock, oRI As clRowIdentifier) As Boolean

    ''' <summary>
    ''' Returns the clRowIdentifier of an existing record with that address in the given table.
    ''' </summary>
    Function CrmFindConflictingRecordWithAddressInTable(strTableID As String, strAddrId As String) As clRowIdentifier
End Interface
