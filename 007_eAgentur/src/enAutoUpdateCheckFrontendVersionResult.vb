''' <summary>
''' Result of mdAutoUpdate.CheckFrontendVersion: the frontend version recorded in the database
''' (FrontEndVersionNET) against the running program.
''' </summary>
Public Enum enAutoUpdateCheckFrontendVersionResult
    SameVersion = 0
    ''' <summary>Nothing recorded yet, or the running program is newer.</summary>
    BackendNewerThanFrontend = 1
    ''' <summary>The database records a newer frontend than the running program.</summary>
    FrontendNewerThanBackend = 2
End Enum
