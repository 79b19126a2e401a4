''' <summary>
''' Program-wide types of mimevel.common, imported by the C# parts with "using static".
''' </summary>
Public Module GlobalTypes

End Module
