''' <summary>
''' Where a resubmission line comes from, stored as its priority (WV_Priority, 78814): lines without a
''' priority count as interactive, the priority a process state gets when it is made (clProcessState.SetDefaults).
''' </summary>
Public Enum enActionOrigin
    enInteractive = 5
End Enum
