''' <summary>
''' Gives other code the main window's data block, current record, selected rows and a status
''' update.
''' </summary>
Public Interface IMainForm
    ReadOnly Property DataBlock As clDataBlock
    Sub SetStatusInformation()

    Sub InitMimevelSupportUserChooser()
    Function GetCurrentRecord() As clRowIdentifier
    Function GetSelectedRIDs() As List(Of clRowIdentifier)

    Function GetPossibleRecipientsForArchive() As List(Of clRowIdentifier)

End Interface
