' Gives clEvent one shared, read-only string visible within the assembly.
Imports eAgentur.BKEBase
Imports eAgentur.xtbl
Imports mimevel.common.Exceptions

Partial Public Class clEvent : Inherits clRowObjectsBase

    Friend Shared ReadOnly cstrListChanged As String = "EventListChanged"

End Class
