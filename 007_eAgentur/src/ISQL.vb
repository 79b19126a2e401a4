''' <summary>
''' Einfaches Interface für alle Klassen, welche als SQL-String generiert werden können.
''' </summary>
Public Interface ISQL

    ''' <summary>
    ''' Liefert das SQL.
    ''' </summary>
    Function GetSQL() As String

End Interface

''' <summary>Interface that should implement different behaviour for different FROM flags</summary>
Public Interface ISQLEx
    Inherits ISQL

    ''' <summary>Liefert je nach übergebenen Flags unterschiedliches SQL zurück.</summary>
    ''' <returns>dynamic SQL</returns>
    Function GetSQLEx(ByVal nFromFlags As enSqlFlags) As String
End Interface
