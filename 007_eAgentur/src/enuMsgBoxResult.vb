Partial Public Module mdGlobals

    ''' <summary> Rückgabewerte der Schaltflächen eines Hinweisdialogs (ShowInfo mit _Option), wie die Ergebnisse einer Windows-MessageBox. </summary>
    Public Enum enuMsgBoxResult
        _MSGBOX_SPEC_IDA_ABORT = 3
        _MSGBOX_SPEC_IDA_YES = 6
    End Enum

End Module
