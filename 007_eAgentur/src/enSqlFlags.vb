''' <summary>
''' Options for building and running SQL statements, ORed together and tested with IsFlagSet.
''' NoLock is the same flag as WithNoLock: both add the SQL Server table hint WITH (NOLOCK).
''' </summary>
<Flags()>
Public Enum enSqlFlags
    None = 0
    WithNoLock = &H1
    NoLock = WithNoLock
    ReadUncommited = &H2
    DistinctData = &H4
End Enum
