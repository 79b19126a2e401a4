' Mass-action pre/post hook class in which the run-level and per-item hooks are all overridden
' with empty bodies, so nothing extra happens before or after a run or any item.
Imports Newtonsoft.Json.Linq
Imports eAgentur.modMailingSystem
Imports System.Drawing.Printing

Public Class Codebase_KampagnePrePostTest
    Inherits mdBaseScripts.BaseMassActionPrePostScript

    Public Overrides Sub AfterItem(oReportDataBlock As clDataBlock, oID As clRowIdentifier)
    End Sub

    Public Overrides Sub AfterRun(oIDs As IEnumerable(Of clRowIdentifier))
    End Sub

    Public Overrides Sub BeforeItem(oReportDataBlock As clDataBlock, oID As clRowIdentifier)
    End Sub

    Public Overrides Sub BeforeRun(oIDs As IEnumerable(Of clRowIdentifier))
    End Sub
End Class
