''' <summary>
''' Declares change and key-down events; EA_Changed passes the sender and the changed clFieldData.
''' </summary>
Public Interface IEAChanged
    Delegate Sub EA_ChangedEventHandler(ByVal Sender As Object, e As clRowData.clFieldData)
    Delegate Sub EA_KeyDownEventHandler(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs)

    Event EA_KeyDown As EA_KeyDownEventHandler
    Event EA_Changed As EA_ChangedEventHandler

End Interface
