''' <summary>
''' Oberklasse für Klassen, denen ein Datenblock zugewiesen werden soll
''' </summary>
Public Class clManagedClass
    Protected DataBlock As clDataBlock

    ''' <summary>
    ''' Konstruktor ohne parameter für vererbte Klassen
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Konstruktor mit einem Datenblock (benötigt für vererbte Klassen)
    ''' </summary>
    ''' <param name="oDataBlock">Der Datenblock, auf dem gearbeitet wird</param>
    Sub New(ByVal oDataBlock As clDataBlock)
        DataBlock = oDataBlock
    End Sub

End Class

''' <summary>
''' Erweiterte Version von clManagedClass, mit Identifier, welche auf dem gleichen Datenblock arbeitet
''' </summary>
Public Class clManagedClassWithIdentifier
    Inherits clManagedClass

    Public Identifier As clRowIdentifier

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub


    ''' <summary>
    ''' Gibt einen Wert aus dem Datensatz zurück
    ''' </summary>
    ''' <param name="strFieldID">Die <see cref="mdFieldmap.FieldMap.Entry.FieldID">FieldID</see> für welche der Wert benötigt wird</param>
    ''' <returns>der Wert der Spalte</returns>
    Public Function GetField(ByVal strFieldID As String) As Object

        Try
            Dim oSQL As New clSQLQuery(DataBlock)

            oSQL.AddSimpleWhereClause(Identifier.Table.TableID & "000", Identifier.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            oSQL.AddSimpleWhereClause(Identifier.Table.TableID & "999", Identifier.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            oSQL.AddField(strFieldID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

            Return DataBlock.DataEngine.GetValueFromQuery(oSQL, True, Nothing, True)
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try

        Return Nothing
    End Function

End Class
