''' <summary>
''' Tabellen, die SQL über clSQLStringBuilder mit ihrem Namen anspricht (ohne Eintrag in der FieldMap):
''' WVR (Wiedervorlage-Regeln) und ASR (deren Zuordnungen).
''' </summary>
Public NotInheritable Class clTableRegistry
    Public Shared ReadOnly WVR As New clTableRegistry("WVR")
    Public Shared ReadOnly ASR As New clTableRegistry("ASR")

    Public ReadOnly Property Name As String

    Private Sub New(strName As String)
        Name = strName
    End Sub

    ''' <summary>Spalte dieser Tabelle im SQL, z.B. "WVR.W00ID".</summary>
    Public Function ColumnSQL(strColumn As String) As String
        Return Name & "." & strColumn
    End Function
End Class
