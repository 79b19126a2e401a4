' Reads JSON text into a JSONHashTable that maps keys to strings, numbers, booleans, Nothing,
' nested tables and ArrayLists. ParseJSON scans one character at a time with a nesting counter and
' a marker for the last opening token; nested objects are buffered and parsed recursively by
' ParseJSON, arrays are handed to ParseSquareBracket, which yields ArrayLists and recurses for its
' own nested containers. Unquoted scalars from both go through GetValueWithDataType, which yields
' a Boolean, a Double or Nothing and throws JSONParseException otherwise. JSONHashTable then reads
' values back by slash-separated paths with bracketed array indices.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports mimevel.common.Exceptions

Public Class clJSON
  Private Const COMMA As Char = ","c
  Private Const DOUBLEP As Char = ":"c
  Private Const QUOTE As Char = """"c
  Private Const CURLYBRACKET_OPEN As Char = "{"c
  Private Const CURLYBRACKET_CLOSED As Char = "}"c
  Private Const SQUAREBRACKET_OPEN As Char = "["c
  Private Const SQUAREBRACKET_CLOSED As Char = "]"c

  Public Sub New()

  End Sub

  ''' <summary>
  ''' intBrakertcount is the nesting depth, lastObjectWasBracket remembers whether the last token
  ''' seen at depth 0 was a quote, a brace, a bracket or a colon, and boolAssignValue is True while
  ''' the next quoted string is a key and False after a colon, when it is a value. E.g.
  ''' '"a":1,"b":"x"' stores a = 1.0 as a Double and b = "x"; keys are trimmed, string values are
  ''' not. Hashtable.Add throws on a repeated key.
  ''' </summary>
  Public Shared Function ParseJSON(strJSON As String) As JSONHashTable
    Dim hstResolveData As New JSONHashTable
    Dim boolAssignValue As Boolean = True
    Dim strKeyValue As String = String.Empty
    Dim intBrakertcount As Integer = 0
    Dim lastObjectWasBracket As Char

    'Build workingbuffer to store values of JSON to parse
    Dim sbWorkingBuffer As New StringBuilder

    For intCounter As Integer = 0 To strJSON.Length - 1
      Select Case intBrakertcount
        Case 0
          'There is no open wrapper object therefor all quotes are key quotes expect just the escaped ones are inside allready opened wrapper object
          Select Case strJSON(intCounter)
            ' A colon switches to value mode; characters up to the next comma at depth 0 are then
            ' collected as an unquoted scalar.
            Case DOUBLEP
              lastObjectWasBracket = DOUBLEP
              boolAssignValue = False

            Case QUOTE
              lastObjectWasBracket = QUOTE
              intBrakertcount += 1
              'Start new buffer to get key string with next loop
              sbWorkingBuffer = New StringBuilder

            Case CURLYBRACKET_OPEN
              lastObjectWasBracket = CURLYBRACKET_OPEN
              intBrakertcount = intBrakertcount + 1

            Case SQUAREBRACKET_OPEN
              lastObjectWasBracket = SQUAREBRACKET_OPEN
              intBrakertcount = intBrakertcount + 1

            ' Whitespace after a colon lands in the buffer too; it is discarded when a quote opens
            ' a new buffer, and trimmed by GetValueWithDataType for scalars.
            Case Else
              If lastObjectWasBracket = DOUBLEP Then
                Select Case strJSON(intCounter)
                  Case COMMA
                    If Not boolAssignValue Then
                      hstResolveData.Add(strKeyValue, GetValueWithDataType(sbWorkingBuffer.ToString))
                      boolAssignValue = True
                      'Reset working buffer after value whould be assigned
                      sbWorkingBuffer = New StringBuilder
                    End If

                  Case Else
                    'Build value with each char in between ":" and ","
                    sbWorkingBuffer.Append(strJSON(intCounter))
                End Select

              ElseIf strJSON(intCounter) = COMMA Then
                ' After a quoted, object or array value a comma only returns to key mode, because
                ' that value was already stored when it closed.
                boolAssignValue = True
              End If
          End Select

        Case Else
          Select Case lastObjectWasBracket
            Case QUOTE
              Select Case strJSON(intCounter)
                Case QUOTE
                  intBrakertcount -= 1
                  ' boolAssignValue is not reset when a string value is stored here; the following
                  ' comma does that.
                  If boolAssignValue Then
                    strKeyValue = sbWorkingBuffer.ToString.Trim
                    'Initialize Stringbuilder after key/value pair is written
                    sbWorkingBuffer = New StringBuilder
                  Else
                    hstResolveData.Add(strKeyValue, sbWorkingBuffer.ToString)
                    'Initialize Stringbuilder after key/value pair is written
                    sbWorkingBuffer = New StringBuilder
                  End If

                Case Else
                  If strJSON(intCounter) = "\" Then
                    'Start if statement to determine Escapehandling
                    Select Case strJSON(intCounter + 1)
                      Case QUOTE
                        sbWorkingBuffer.Append(QUOTE)
                        intCounter += 1
                        'The Case statement objects are the second char of the escapesequence
                      Case "\"c
                        sbWorkingBuffer.Append("\"c)
                        intCounter += 1
                      Case "/"c
                        sbWorkingBuffer.Append("/"c)
                        intCounter += 1
                      Case "b"c
                        sbWorkingBuffer.Append(ControlChars.Back)
                        intCounter += 1
                      Case "f"c
                        sbWorkingBuffer.Append(ControlChars.FormFeed)
                        intCounter += 1
                      Case "n"c
                        sbWorkingBuffer.Append(ControlChars.Lf)
                        intCounter += 1
                      Case "r"c
                        sbWorkingBuffer.Append(ControlChars.Cr)
                        intCounter += 1
                      Case "t"c
                        sbWorkingBuffer.Append(ControlChars.Tab)
                        intCounter += 1
                    End Select
                  Else
                    sbWorkingBuffer.Append(strJSON(intCounter))
                  End If

              End Select

            ' Inside an object only braces change the depth; the raw text is buffered and, once
            ' the matching brace brings the depth back to 0, parsed recursively and stored under
            ' the last key.
            Case CURLYBRACKET_OPEN
              Select Case strJSON(intCounter)
                Case CURLYBRACKET_OPEN
                  intBrakertcount += 1
                  sbWorkingBuffer.Append(strJSON(intCounter))

                Case CURLYBRACKET_CLOSED
                  intBrakertcount -= 1
                  If intBrakertcount = 0 Then
                    hstResolveData.Add(strKeyValue, ParseJSON(sbWorkingBuffer.ToString))
                    sbWorkingBuffer = New StringBuilder
                  Else
                    sbWorkingBuffer.Append(strJSON(intCounter))
                  End If

                Case Else
                  sbWorkingBuffer.Append(strJSON(intCounter))
              End Select

            ' Arrays are buffered the same way and handed to ParseSquareBracket, giving an
            ' ArrayList under the last key.
            Case SQUAREBRACKET_OPEN
              Select Case strJSON(intCounter)
                Case SQUAREBRACKET_OPEN
                  intBrakertcount += 1
                  sbWorkingBuffer.Append(strJSON(intCounter))

                Case SQUAREBRACKET_CLOSED
                  intBrakertcount -= 1
                  If intBrakertcount = 0 Then
                    Dim alstData As ArrayList
                    alstData = ParseSquareBracket(sbWorkingBuffer.ToString)
                    hstResolveData.Add(strKeyValue, alstData)
                    sbWorkingBuffer = New StringBuilder
                  Else
                    sbWorkingBuffer.Append(strJSON(intCounter))
                  End If

                Case Else
                  sbWorkingBuffer.Append(strJSON(intCounter))
              End Select
          End Select

          ' Reaching the end of the input inside an object or array throws; an unterminated quoted
          ' string is not checked here and is simply not stored.
          If lastObjectWasBracket <> QUOTE AndAlso intCounter = strJSON.Length - 1 AndAlso intBrakertcount <> 0 Then
            Throw New JSONParseException("JSONParseException - Syntax error near " + sbWorkingBuffer.ToString)
          End If
      End Select
    Next

    'Assign the last value when no comma follows it
    If Not boolAssignValue AndAlso lastObjectWasBracket = DOUBLEP AndAlso Not String.IsNullOrWhiteSpace(sbWorkingBuffer.ToString) Then
      hstResolveData.Add(strKeyValue, GetValueWithDataType(sbWorkingBuffer.ToString))
    End If

    Return hstResolveData
  End Function


  '''<summary>
  ''' ParseSquareBracket handles the Recusive building of ArrayLists
  ''' </summary>
  ''' <param name="strString">stored string</param>
  ''' <returns></returns>
  Private Shared Function ParseSquareBracket(strString As String) As ArrayList
    ' Works on the array's inner text without its outer brackets and splits elements at depth 0,
    ' e.g. '1, "a", [2,3]' yields 1.0, "a" and a nested ArrayList holding 2.0 and 3.0.
    Dim alstResolveddata As New ArrayList
    'Representates the depth of "into" a brakcet
    Dim intBrakertcount As Integer = 0
    Dim currentOpenBracket As Char
    Dim strWorkingBuffer As String = String.Empty
    'Iterate the entire length of the brakect at depth 0
    For intCounter As Integer = 0 To strString.Length - 1
      If intBrakertcount = 0 Then
        If strString(intCounter) = CURLYBRACKET_OPEN Then
          currentOpenBracket = CURLYBRACKET_OPEN
          intBrakertcount = intBrakertcount + 1
        ElseIf strString(intCounter) = SQUAREBRACKET_OPEN Then
          currentOpenBracket = SQUAREBRACKET_OPEN
          intBrakertcount = intBrakertcount + 1
        ElseIf strString(intCounter) = QUOTE Then
          currentOpenBracket = QUOTE
          intBrakertcount = intBrakertcount + 1
        Else
          ' Scalar characters accumulate until the next character is a comma, which is skipped, or
          ' until the last character; a buffer holding only whitespace at the end, such as after a
          ' closing quote, is not added.
          If strString(intCounter) <> COMMA Then
            strWorkingBuffer = strWorkingBuffer + strString(intCounter)
            If intBrakertcount = 0 AndAlso strString.Length > intCounter + 1 AndAlso strString(intCounter + 1) = COMMA Then
              alstResolveddata.Add(GetValueWithDataType(strWorkingBuffer))
              strWorkingBuffer = String.Empty
              intCounter = intCounter + 1
              'Case BracketDepth done with last Value and work up to the end of the array
            ElseIf intBrakertcount = 0 AndAlso strString.Length - 1 = intCounter AndAlso Not String.IsNullOrWhiteSpace(strWorkingBuffer) Then
              alstResolveddata.Add(GetValueWithDataType(strWorkingBuffer))
            End If
          End If
        End If
      Else
        If currentOpenBracket = QUOTE Then
          If strString(intCounter) = QUOTE Then
            intBrakertcount -= 1
            If intBrakertcount = 0 Then
              ' The buffer may still hold whitespace read between the comma and the opening quote,
              ' hence the Trim; quoted array strings get no escape decoding and end at the next
              ' quote.
              alstResolveddata.Add(strWorkingBuffer.Trim.Trim(QUOTE))
              strWorkingBuffer = String.Empty
            Else
              strWorkingBuffer = strWorkingBuffer + strString(intCounter)
            End If
          Else
            strWorkingBuffer = strWorkingBuffer + strString(intCounter)
          End If
        ElseIf currentOpenBracket = CURLYBRACKET_OPEN Then
          If strString(intCounter) = CURLYBRACKET_OPEN Then
            intBrakertcount = intBrakertcount + 1
            strWorkingBuffer = strWorkingBuffer + strString(intCounter)
          ElseIf strString(intCounter) = CURLYBRACKET_CLOSED Then
            intBrakertcount = intBrakertcount - 1
            If intBrakertcount = 0 Then
              ' Objects inside arrays are parsed with ParseJSON on their inner text; nested arrays
              ' recurse into this method.
              alstResolveddata.Add(ParseJSON(strWorkingBuffer.Trim))
              strWorkingBuffer = String.Empty
            Else
              strWorkingBuffer = strWorkingBuffer + strString(intCounter)
            End If
          Else
            strWorkingBuffer = strWorkingBuffer + strString(intCounter)
          End If
        ElseIf currentOpenBracket = SQUAREBRACKET_OPEN Then
          If strString(intCounter) = SQUAREBRACKET_OPEN Then
            intBrakertcount = intBrakertcount + 1
            strWorkingBuffer = strWorkingBuffer + strString(intCounter)
          ElseIf strString(intCounter) = SQUAREBRACKET_CLOSED Then
            intBrakertcount = intBrakertcount - 1
            If intBrakertcount = 0 Then
              alstResolveddata.Add(ParseSquareBracket(strWorkingBuffer.Trim))
              strWorkingBuffer = String.Empty
            Else
              strWorkingBuffer = strWorkingBuffer + strString(intCounter)
            End If
          Else
            strWorkingBuffer = strWorkingBuffer + strString(intCounter)
          End If
        End If
        ' Ending the input inside an open string, object or nested array throws.
        If intCounter = strString.Length - 1 AndAlso intBrakertcount <> 0 Then
          Throw New JSONParseException("JSONParseException - Syntax error near " + strString)
        End If
      End If
    Next
    Return alstResolveddata
  End Function

  <SuppressMessage("Performance", "CA1861")>
  Public Shared Function GetValueWithDataType(strValue As String) As Object
    Dim strFloat As String = "^[+-]?[0-9]+\.?[0-9]*([eE][+-][0-9]+)?$"
    Dim strBoolean As String = "^(true|false)$"
    Dim strNull As String = "^(null)$"

    Dim rgxBoolean As New Regex(strBoolean)
    strValue = strValue.Trim
    If rgxBoolean.IsMatch(strValue) Then
      Return Boolean.Parse(strValue)
    End If

    Dim rgxFloat As New Regex(strFloat)
    If rgxFloat.IsMatch(strValue) Then
      Return Double.Parse(strValue, Globalization.NumberFormatInfo.InvariantInfo)
    End If

    Dim rgxNull As New Regex(strNull)
    If rgxNull.IsMatch(strValue) Then
      Return Nothing
    End If

    Throw New JSONParseException("JSONParseException - Cannot get type of: " + strValue)
  End Function

End Class

Public Class JSONParseException
  Inherits Exception

  ''' <summary>
  ''' The only constructor overwrites this text, and Message returns it in place of the base
  ''' exception's message.
  ''' </summary>
  Private mstrMessage As String = "JSONParseException - Unknown"

  Public Sub New(strMessage As String)
    mstrMessage = strMessage
  End Sub

  Public Overrides ReadOnly Property Message As String
    Get
      Return mstrMessage
    End Get
  End Property
End Class

Public Class JSONHashTable
  Inherits Hashtable

  ''' <summary>
  ''' The default indexer takes a path rather than a raw key, so table("a/b") goes through
  ''' getObject.
  ''' </summary>
  Default Public ReadOnly Property Item(path As String) As Object
    Get
      Return getObject(path)
    End Get
  End Property

  ''' <summary>
  ''' Walks a '/'-separated path from this table: a plain segment reads a key from a Hashtable, or
  ''' an index from an ArrayList when numeric; a segment like "items[1][0]" reads the key and then
  ''' each index in turn. E.g. "order/items[1]/name" reads order, element 1 of its items list, then
  ''' name. A missing plain key, a bracket index past the end or a non-container along the way
  ''' yields Nothing; a failed cast, a bad index text or a numeric segment out of range is rethrown
  ''' as JSONParseException.
  ''' </summary>
  Public Function getObject(strDirection As String) As Object
    Try
      Dim obj As Object
      obj = Me

      For Each strPart As String In strDirection.Split("/"c)
        If strPart.Contains("[") Then
          Dim strSplit As String() = strPart.Split("["c)
          obj = CType(obj, Hashtable).Item(strSplit(0))
          For i As Integer = 1 To strSplit.Length - 1
            Dim intIndex As Integer
            intIndex = Integer.Parse(strSplit(i).TrimEnd("]"c))
            If CType(obj, ArrayList).Count > intIndex Then
              obj = CType(obj, ArrayList).Item(intIndex)
            Else
              obj = Nothing
            End If
          Next
        ElseIf TypeOf obj Is Hashtable Then
          obj = CType(obj, Hashtable).Item(strPart)
        ElseIf TypeOf obj Is ArrayList AndAlso IsNumeric(strPart) Then
          obj = CType(obj, ArrayList).Item(MakeInt(strPart))
        Else
          Return Nothing
        End If
      Next

      Return obj
    Catch ex As Exception
      Throw New JSONParseException("JSONParseException - Cannot find determined path")
    End Try

  End Function

  Public Function GetValue(strPath As String) As String
    ' Any failure, including a path error from getObject, gives String.Empty instead of an
    ' exception; values that are found are turned into text with MakeText.
    Try
      Return MakeText(getObject(strPath))
    Catch ex As System.Exception
      Return String.Empty
    End Try
  End Function
End Class
