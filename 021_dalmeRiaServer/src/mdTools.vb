''' <summary>The program's helpers that the requests call as mdTools, and StripBOM, which only they need.</summary>
Friend Module mdTools

    Function IsNotEmpty(o As Object) As Boolean
        Return eAgentur.mdTools.IsNotEmpty(o)
    End Function

    Function DebugMode() As Boolean
        Return eAgentur.mdTools.DebugMode()
    End Function

    ''' <summary>The bytes without a leading UTF-8 byte order mark.</summary>
    Function StripBOM(data As Byte()) As Byte()
        If data IsNot Nothing AndAlso data.Length >= 3 AndAlso data(0) = &HEF AndAlso data(1) = &HBB AndAlso data(2) = &HBF Then Return data.Skip(3).ToArray()
        Return data
    End Function

End Module
