''' <summary>
''' Subclasses BaseInternalCode without adding or overriding any member.
''' </summary>
Public Class MusterInternalCode
    Inherits BaseInternalCode


End Class
