Imports System.Data.Common
Imports System.Text

''' <summary>
''' Baut eine SELECT-Anweisung über Tabellen aus clTableRegistry. Spalten und Text gehen in den
''' SELECT-Teil; From, InnerJoin und Where füllen ihre eigenen Teile, die ToString in SQL-Reihenfolge
''' zusammensetzt. Die Werte der Bedingungen gehen als Parameter (@p0, @p1, ...) in Parameters.
''' </summary>
Public Class clSQLStringBuilder
    Private ReadOnly moSelect As StringBuilder
    Private ReadOnly moFrom As New StringBuilder
    Private ReadOnly moJoins As New StringBuilder
    Private ReadOnly moWhere As New StringBuilder
    Private mnOpenParentheses As Integer = 0

    ''' <summary>Die Parameter der Werte, die Where.Condition eingesetzt hat, in ihrer Reihenfolge.</summary>
    Public ReadOnly Property Parameters As New List(Of DbParameter)

    Public Sub New(nColumns As Integer)
        moSelect = New StringBuilder(nColumns * 32)
    End Sub

    Public Function AppendLine(Optional strText As String = "") As clSQLStringBuilder
        moSelect.AppendLine(strText)
        Return Me
    End Function

    Public Function Space(nCount As Integer) As clSQLStringBuilder
        moSelect.Append(" "c, nCount)
        Return Me
    End Function

    ''' <summary>Spalte des SELECT-Teils; vor jeder außer der ersten (bFirst) steht ein Komma.</summary>
    Public Function Column(oTable As clTableRegistry, strColumn As String, Optional bFirst As Boolean = False) As clSQLStringBuilder
        moSelect.Append(If(bFirst, "", ", ")).Append(oTable.ColumnSQL(strColumn))
        Return Me
    End Function

    ''' <summary>Schließt die Zeile des SELECT-Teils ab.</summary>
    Public Sub Raus()
        moSelect.AppendLine()
    End Sub

    Public ReadOnly Property From As New clFromPart(Me)
    Public ReadOnly Property InnerJoin As New clJoinPart(Me)
    Public ReadOnly Property Where As New clWherePart(Me)
    Public ReadOnly Property Parentheses As New clParenthesesPart(Me)

    Public Overrides Function ToString() As String
        Return moSelect.ToString & moFrom.ToString & moJoins.ToString & moWhere.ToString & New String(")"c, mnOpenParentheses)
    End Function

    Public Class clFromPart
        Private ReadOnly moBuilder As clSQLStringBuilder
        Friend Sub New(oBuilder As clSQLStringBuilder)
            moBuilder = oBuilder
        End Sub
        Public Function Table(oTable As clTableRegistry) As clSQLStringBuilder
            moBuilder.moFrom.Append(" FROM ").Append(oTable.Name)
            Return moBuilder
        End Function
    End Class

    Public Class clJoinPart
        Private ReadOnly moBuilder As clSQLStringBuilder
        Friend Sub New(oBuilder As clSQLStringBuilder)
            moBuilder = oBuilder
        End Sub
        Public Function Table(oTable As clTableRegistry) As clJoinPart
            moBuilder.moJoins.Append(" INNER JOIN ").Append(oTable.Name)
            Return Me
        End Function
        Public Function [ON](oTable As clTableRegistry, strColumn As String) As clJoinPart
            moBuilder.moJoins.Append(" ON ").Append(oTable.ColumnSQL(strColumn))
            Return Me
        End Function
        Public Function IsEqual(oTable As clTableRegistry, strColumn As String) As clSQLStringBuilder
            moBuilder.moJoins.Append(" = ").Append(oTable.ColumnSQL(strColumn))
            Return moBuilder
        End Function
    End Class

    Public Class clWherePart
        Private ReadOnly moBuilder As clSQLStringBuilder
        Friend Sub New(oBuilder As clSQLStringBuilder)
            moBuilder = oBuilder
        End Sub
        ''' <summary>Bedingung "Spalte = @pN", der Wert als Parameter; die erste öffnet "WHERE (", weitere folgen mit AND.</summary>
        Public Function Condition(oTable As clTableRegistry, strColumn As String, lValueType As enValueType, oValue As Object) As clSQLStringBuilder
            If moBuilder.moWhere.Length = 0 Then
                moBuilder.moWhere.Append(" WHERE (")
                moBuilder.mnOpenParentheses += 1
            Else
                moBuilder.moWhere.Append(" AND ")
            End If
            moBuilder.moWhere.Append(oTable.ColumnSQL(strColumn)).Append(" = @p").Append(moBuilder.Parameters.Count)
            moBuilder.Parameters.Add(DBLayer.NewParameter("@p" & moBuilder.Parameters.Count, If(oValue, DBNull.Value)))
            Return moBuilder
        End Function
    End Class

    Public Class clParenthesesPart
        Private ReadOnly moBuilder As clSQLStringBuilder
        Friend Sub New(oBuilder As clSQLStringBuilder)
            moBuilder = oBuilder
        End Sub
        ''' <summary>Schließt die zuletzt geöffnete Klammer des WHERE-Teils.</summary>
        Public Function EndParentheses() As clSQLStringBuilder
            If moBuilder.mnOpenParentheses > 0 Then
                moBuilder.moWhere.Append(")")
                moBuilder.mnOpenParentheses -= 1
            End If
            Return moBuilder
        End Function
    End Class
End Class
