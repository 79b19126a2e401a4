' Converts loosely typed values, such as database fields that may be DBNull, Json.NET JValue
' tokens, strings and numbers, into Integer, Long, String and Boolean, returning 0, "" or False
' rather than throwing. IsBad defines missing input as Nothing, DBNull or an empty string. The
' Nullable variants map missing input to Nothing, and JValue tokens are unwrapped to their
' underlying value before conversion.
Imports Newtonsoft.Json.Linq

''' <summary>
''' Hilfsfunktionen zur Typkonvertierung
''' </summary>
Public Module mdCommonTypes

    Private Function IsNumeric(o As Object) As Boolean
        ' Receives the TryParse output, which is discarded; only the success flag is used.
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
            ' Other types count as numeric when their text parses as a Double, for example "3.5"
            ' or "1e3".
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
                    ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4; values outside
                    ' the Integer range throw OverflowException, which the Catch turns into 0.
                    Return CInt(oDing)
                End If
                If TypeOf oDing Is Boolean Then
                    ' True becomes 1 and False becomes 0.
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
            ' Unparsable text still gives 0 here, so Nothing marks only missing input, not bad
            ' input.
            Return MakeInt(oDing)
        End If
    End Function

    Public Function MakeLong(v As Object) As Long
        Try
            If Convert.IsDBNull(v) OrElse v Is Nothing Then
                Return 0
            End If
            ' A whitespace-only string is not empty, so it reaches CLng, throws, and the Catch
            ' returns 0.
            If TypeOf v Is String AndAlso String.IsNullOrEmpty(MakeText(v)) Then
                Return 0
            End If
            Return CLng(v)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Text of a value: "" for Nothing and DBNull, JValue by its value
    ''' </summary>
    Public Function MakeText(oDing As Object) As String
        If oDing Is Nothing OrElse Convert.IsDBNull(oDing) Then
            Return ""
        End If
        If TypeOf oDing Is JValue Then
            Return MakeText(CType(oDing, JValue).Value)
        End If
        ' CStr formats numbers and dates with the current culture, so a Double may appear with a
        ' comma as the decimal separator.
        If TypeOf oDing Is IConvertible Then
            Return CStr(oDing)
        End If
        Return oDing.ToString()
    End Function

    ''' <summary>
    ''' Boolean of a value: True, "true" and numbers other than 0 are True; Nothing, DBNull and any other text are False
    ''' </summary>
    Public Function MakeBool(oDing As Object) As Boolean
        If IsBad(oDing) Then
            Return False
        End If
        If TypeOf oDing Is JValue Then
            Return MakeBool(CType(oDing, JValue).Value)
        End If
        If TypeOf oDing Is Boolean Then
            Return CBool(oDing)
        End If
        Dim bValue As Boolean
        If Boolean.TryParse(MakeText(oDing).Trim(), bValue) Then
            Return bValue
        End If
        ' Text that is neither a Boolean nor numeric, such as "yes", yields False; "2" yields True
        ' and "0" yields False.
        Return IsNumeric(oDing) AndAlso CDbl(oDing) <> 0
    End Function

    Public Function MakeTextNullable(oDing As Object) As String
        ' Unlike MakeText, missing input gives Nothing here, while an empty string stays "".
        If oDing Is Nothing Then
            Return Nothing
        ElseIf Convert.IsDBNull(oDing) Then
            Return Nothing
        Else
            Return MakeText(oDing)
        End If
    End Function

End Module
