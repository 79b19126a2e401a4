' Scores every top-level address against one given address and returns the likely duplicates, with
' the highest score first. The compare definitions are filled in by an event call. Each definition
' becomes one SQL CASE term that adds its exact-match weight, or else its SOUNDEX weight, or else
' 0. The terms are summed into a computed Score column. One query then filters the rows by
' threshold and ignore flags, and each result row becomes a clDuplicate that carries its Score and
' Dup values.
Imports System.Text

<TableID("B0")>
Public Class clDuplicate
    Inherits clAddress

    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, strAdID As String)
        MyBase.New(oDataBlock, strAdID)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Used for rows from GetDuplicates' query, where Score and Dup are computed columns rather
    ''' than stored address fields.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oDataRow As DataRow)
        Me.New(oDataBlock, New clRowData(oDataRow))
        Score = MakeInt(oDataRow("Score"))
        Dup = MakeBool(oDataRow("Dup"))
    End Sub

    Public Property Info As String
    Public Property Dup As Boolean
    Public Property Score As Integer

    Public Enum enCompareMode
        Standard
        Telephone
        Street
        EMail
    End Enum

    Public Structure CompareDefinition
        Public FieldID As String
        Public ScoreExact As Integer
        Public ScoreSoundex As Integer
        Public CompareMode As enCompareMode
        Public FieldIDGroup() As String
    End Structure

    Public Shared Function GetDuplicates(oDataBlock As clDataBlock, strSchwelle As String, oRow As clRowData, Optional bInklIgnorierte As Boolean = False) As List(Of clDuplicate)
        Dim res As New List(Of clDuplicate)
        Dim sql As New StringBuilder
        Dim compareDefinitionen As New List(Of CompareDefinition)
        ' The definitions list is filled by the event before the Nothing check, so the event fires
        ' even when no row is given.
        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enCompareDefinition, compareDefinitionen)

        If oRow Is Nothing Then Return res


        For Each compareDef In compareDefinitionen

            Dim fieldvalue As New StringBuilder()
            Dim fieldCheck As New StringBuilder("CASE WHEN (")
            ' The nested loops compare every column in the group (j) against every value of the
            ' given row (i). A value in one field of the group can therefore match a stored value
            ' in another field of the group.
            For j As Integer = 0 To compareDef.FieldIDGroup.Length - 1
                For i As Integer = 0 To compareDef.FieldIDGroup.Length - 1
                    Dim oFieldData As clRowData.clFieldData = oRow.FieldData(compareDef.FieldIDGroup(i), Nothing)
                    Dim fieldvalueOne As String = oFieldData.ValueString
                    If fieldvalue.Length > 0 Then fieldvalue.Append(" OR ")
                    ' An empty input value adds "1 = 0", which keeps the OR chain well-formed but
                    ' can never match.
                    If IsEmpty(fieldvalueOne) Then
                        fieldvalue.Append("1 = 0")
                    Else
                        fieldvalue.Append("(")
                        ' FormatCompare is applied to both the column and the literal, so both
                        ' sides are normalised the same way before they are compared.
                        fieldvalue.Append(FormatCompare(oDataBlock.FieldMap(compareDef.FieldIDGroup(j)).RealFieldName(), compareDef.CompareMode)).Append(" = ").Append(FormatCompare(oFieldData.GetSQL("", ""), compareDef.CompareMode))
                        ' Both sides must be non-empty after normalising, so two blank or fully
                        ' stripped values never count as an exact match.
                        fieldvalue.Append(" AND ").Append(FormatCompare(oDataBlock.FieldMap(compareDef.FieldIDGroup(j)).RealFieldName(), compareDef.CompareMode)).Append(" <> '' ")
                        fieldvalue.Append(" AND ").Append(FormatCompare(oFieldData.GetSQL("", ""), compareDef.CompareMode)).Append(" <> '' ")
                        fieldvalue.Append(")")
                    End If
                Next
            Next
            fieldCheck.Append(fieldvalue).Append(") ")
            fieldCheck.Append("THEN " & compareDef.ScoreExact & " ELSE ")
            ' With no SOUNDEX weight, a failed exact match adds 0. Otherwise a nested CASE tries
            ' SOUNDEX, using the raw column without FormatCompare.
            If compareDef.ScoreSoundex = 0 Then
                fieldCheck.Append("0 END ")
            Else
                fieldvalue = New StringBuilder
                fieldCheck.Append("CASE WHEN (")
                For j As Integer = 0 To compareDef.FieldIDGroup.Length - 1
                    For i As Integer = 0 To compareDef.FieldIDGroup.Length - 1
                        Dim oFieldData As clRowData.clFieldData = oRow.FieldData(compareDef.FieldIDGroup(i), Nothing)
                        Dim fieldvalueOne As String = oFieldData.ValueString
                        If fieldvalue.Length > 0 Then fieldvalue.Append(" OR ")
                        If String.IsNullOrWhiteSpace(fieldvalueOne) Then
                            fieldvalue.Append("1 = 0")
                        Else
                            fieldvalue.Append("SOUNDEX(").Append(oDataBlock.FieldMap(compareDef.FieldIDGroup(j)).RealFieldName()).Append(") = SOUNDEX('").Append(EscapeSql(fieldvalueOne)).Append("') ")
                        End If
                    Next
                Next
                fieldCheck.Append(fieldvalue)
                ' Closes the inner SOUNDEX CASE and the outer exact CASE. For a 30/20 definition,
                ' a term yields 30, 20 or 0.
                fieldCheck.Append(") THEN ").Append(compareDef.ScoreSoundex).Append(" ELSE 0 END END ")
            End If

            ' The terms are summed. For example, an exact match on B0804 (10) plus a SOUNDEX-only
            ' match on B0805 (20) gives a Score of 30.
            If sql.Length > 0 Then sql.AppendLine(" + ")
            sql.Append(fieldCheck)

        Next
        sql.Append(" AS Score")

        ' execute
        Dim strsqllike As String = "SELECT * FROM (" & vbNewLine & _
                                   "SELECT *, Dup = CASE WHEN ',' + AD_IgnoreDup + ',' LIKE '%," & EscapeSql(oRow.Serialize()) & ",%' OR AD_DupIgnore != 0 THEN 1 ELSE 0 END," & vbNewLine & _
                                         sql.ToString() & vbNewLine & _
                                   "FROM Agentur_AD_Adressen" & vbNewLine & _
                                   "WHERE IsNull(AD_ParentID, '') = '' " & If(oRow.Key.Equals("none"), "", "AND NOT (AD_ID = '" & EscapeSql(oRow.Key) & "' AND AD_Owner = '" & EscapeSql(oRow.Owner) & "')") & vbNewLine & ") ad" & vbNewLine & _
                                   "WHERE Score >= " & MakeInt(strSchwelle) & IIf(bInklIgnorierte, "", " AND Dup = 0") & vbNewLine & _
                                   "ORDER BY Score DESC"

        ' The query sets Dup to 1 when the candidate lists the serialized given row in its
        ' comma-wrapped AD_IgnoreDup or has AD_DupIgnore set. It excludes child addresses, and it
        ' excludes the given row itself unless its key is "none". It keeps Score at or above the
        ' threshold, and keeps only Dup = 0 rows unless bInklIgnorierte is set.
        For Each row As DataRow In oDataBlock.GetDataEngine().GetDataTableFromQuery(strsqllike, True, Nothing, -1).Rows
            res.Add(New clDuplicate(oDataBlock, row))
        Next
        Return res

    End Function

    ''' <summary>
    ''' Doubles single quotes so values can be embedded in SQL string literals. Nothing is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function EscapeSql(str As String) As String
        If str Is Nothing Then Return str
        Return str.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Five single-field definitions. B0809 and B0833 have no SOUNDEX weight, so they only score on
    ''' exact matches.
    ''' </summary>
    Public Shared Sub GetCompareDefinitionen(colDefinitionen As List(Of CompareDefinition))
        colDefinitionen.Add(GetCompareDef({"B0804"}, 10, 5))
        colDefinitionen.Add(GetCompareDef({"B0805"}, 30, 20))
        colDefinitionen.Add(GetCompareDef({"B0807"}, 20, 10, enCompareMode.Street))
        colDefinitionen.Add(GetCompareDef({"B0809"}, 10, 0))
        colDefinitionen.Add(GetCompareDef({"B0833"}, 30, 0))
    End Sub

    Public Shared Function GetCompareDef(strFieldID() As String, nScoreExact As Integer, nScoreSoundex As Integer, Optional nMode As enCompareMode = enCompareMode.Standard) As CompareDefinition
        Return New CompareDefinition With {.FieldIDGroup = strFieldID, .ScoreExact = nScoreExact, .ScoreSoundex = nScoreSoundex, .CompareMode = nMode}
    End Function

    Private Shared Function FormatCompare(str As String, nMode As enCompareMode) As String
        Select Case nMode
            Case enCompareMode.Street
                ' Removes spaces, dots and hyphens, and shortens "straße" or "strasse" to "str".
                ' For example, "Hauptstraße 5" and "Hauptstr. 5" both become "Hauptstr5".
                Return "REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(" & str & ", ' ', ''), 'straße', 'str'), 'strasse', 'str'), '.', ''), '-', '')"
            Case enCompareMode.Telephone
                ' Removes every "49" and then every "0" from the dbo.OnlyNumbers result, wherever
                ' they occur in the string.
                Return "REPLACE(REPLACE(dbo.OnlyNumbers(" & str & "), '49', ''), '0', '')"
            Case enCompareMode.EMail
                Return "REPLACE(REPLACE(REPLACE(REPLACE(" & str & ", '@', ''), '_', ''), '.', ''), '-', '')"
            Case Else
                Return str
        End Select
    End Function

End Class
