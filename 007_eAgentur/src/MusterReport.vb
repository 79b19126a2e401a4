''' <summary>
''' Subclasses BaseReport without adding or overriding any member.
''' </summary>
Public Class MusterReport
    Inherits BaseReport

End Class
