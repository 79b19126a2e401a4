''' <summary>
''' A persistent string list; it passes the name, two identity functions and a string-equality
''' comparison to the base list.
''' </summary>
Public Class clPersistentStringList
    Inherits clPersistentList(Of String)

    Public Sub New(ByVal strName As String)
        MyBase.New(strName, Function(s As String) s, Function(s As String) s, Function(i As String, j As String) i = j)
    End Sub

End Class
