Imports Newtonsoft.Json.Linq

''' <summary>
''' Hilfsfunktionen zur Typkonvertierung
''' </summary>
Public Module mdCommonTypes

    Private Function IsNumeric(o As Object) As Boolean
        Static dblParsed As Double

        Try
            If TypeOf o Is Double Then
                Return True
            End If
            If TypeOf o Is Integer Then
                Return True
            End If
            If TypeOf o Is Decimal Then
                Return True
            End If
            Return Double.TryParse(MakeText(o), dblParsed)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function IsBad(o As Object) As Boolean
        If o Is Nothing OrElse Convert.IsDBNull(o) Then
            Return True
        ElseIf TypeOf o Is String AndAlso CStr(o) = "" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function MakeInt(oDing As Object) As Integer
        If IsBad(oDing) Then
            Return 0
        Else
            Try
                If TypeOf oDing Is JValue Then
                    oDing = CType(oDing, JValue).Value
                End If
                If IsNumeric(oDing) Then
                    Return CInt(oDing)
                End If
                If TypeOf oDing Is Boolean Then
                    Return Convert.ToInt32(oDing)
                End If
                Dim intValue As Integer = 0
                If Integer.TryParse(CStr(oDing), intValue) Then
                    Return intValue
                End If
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function

    Public Function MakeIntNullable(oDing As Object) As Integer?
        If IsBad(oDing) Then
            Return Nothing
        Else
            Return MakeInt(oDing)
        End If
    End Function

    Public Function MakeLong(v As Object) As Long
        Try
            If Convert.IsDBNull(v) OrElse v Is Nothing Then
                Return 0
            End If
            If TypeOf v Is String AndAlso String.IsNullOrEmpty(MakeText(v)) Then
                Return 0
            End If
            Return CLng(v)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function MakeTextNullable(oDing As Object) As String
        If oDing Is Nothing Then
            Return Nothing
        ElseIf Convert.IsDBNull(oDing) Then
            Return Nothing
        Else
            Return MakeText(oDing)
        End If
    End Function

End Module
