' Represents one row of table "77", whose properties are bound to field IDs by the FieldID
' attribute, and runs the resubmission for that rule. Execute queries the rule's target table,
' left-joined to table "78", keeping only target rows without a matching "78" row that also
' satisfy the rule's SQL Condition. For each row found it opens the process named by ProcessID,
' stamps the current step's state with Reason and ID, saves it and calls CheckAction(True),
' reporting progress through the callback.
Imports eAgentur.Fields
Imports System.ComponentModel

Public Class clWiederVorlageRegel
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Each Description attribute holds the display text of its condition.
    ''' </summary>
    Public Enum enSpecialConditions
        <Description("Druck")>
        print = 1
        <Description("Scan")>
        scan = 2
    End Enum

    ''' <summary>
    ''' Table ID shared as prefix by the field IDs below.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "77"
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("77000")> Public Property ID() As String
    <FieldID("77800")> Public Property Condition As String
    <FieldID("77801")> Public Property Reason As String

    <FieldID("77802")> Public Property TargetTableID As String
    <FieldID("77803")> Public Property AllowedSystemChars As String
    <FieldID("77804")> Public Property AllowRecurAfterDays As Integer
    <FieldID("776A0")> Public Property [ProcessID] As String
    <FieldID("7767S")> Public Property [CaseType] As String

    <FieldID("77806")> Public Property [AutoStart] As Boolean
    <FieldID("77807")> Public Property [AdditionalProcessData] As String
    ' Angaben der Regel aus WVR (clPrintJob), ohne Feld in WR.
    Public Property Description As String
    Public Property Figure As String
    Public Property Individual As Boolean
    Public Property IsIntegrated As Boolean
    Public Property OnlyImmediately As Boolean
    Public Property EntryDateLimit As Integer
    Public Property Target As String
    Public Property RecordState As String

End Class

Partial Public Class clWiederVorlageRegel

    ''' <summary>
    ''' Erledigt die Wiedervorlage aller auffindbaren Datensätze dieser Regel
    ''' </summary>
    ''' <param name="oProgress"></param>
    ''' <remarks></remarks>
    Public Sub Execute(oProgress As clProgressCallback)
        Dim oQDesign As New clSQLQuery(DataBlock)
        Dim strSQLOutput As String
        Dim oSQLSplit As New clSQLSplit
        Dim strExpression As String

        ' Without a target table nothing is queried and the method returns silently.
        If Not IsEmpty(TargetTableID) Then
            'Kopfdaten
            oQDesign.AddField(TargetTableID & "000")
            ' Read back by position: result columns 0 and 1 feed the row identifier in the loop.
            oQDesign.AddField(TargetTableID & "999")

            'Join WV hinzufügen
            oQDesign.SetupJoin(TargetTableID, TargetTableID & "000", "78", "78801", enClause_Operator.Clause_Equals, JOIN_TYPE.LEFT_JOIN)
            ' Keeps only target rows for which the left join found no row.
            oQDesign.AddSimpleWhereClause("78000", Nothing, , , enClause_Operator.Clause_IS)

            oSQLSplit.SQLInputString = oQDesign.SQL

            'weitere Where-Clouse für WV Blätter
            strExpression = clDataEngine.GetSQLPart("78677", ID, False)

            ' Example: with 30 days, only joined rows whose "78813" value is on or after today
            ' minus 30 days still match, so older ones stop excluding the target row and it is
            ' picked up again.
            If AllowRecurAfterDays > 0 Then
                strExpression = strExpression & " AND " & clDataEngine.GetSQLPart("78813", Now.Date.AddDays(-AllowRecurAfterDays), False, enClause_Operator.Clause_EqualorGreater)
            End If

            ' Appended to the FROM part after the join, so the rule filter narrows which joined
            ' rows count as a match instead of filtering the result.
            oSQLSplit.SQLFrom &= " AND " & strExpression

            ' An empty Condition ends the run before any query is executed.
            If String.IsNullOrEmpty(Me.Condition) Then
                LogWarning("clWiederVorlageRegel", $"Wiedervorlageregel {ID} mit Autostart = False und Bedingung = Null/Empty")
                Return
            End If

            'Where-Clouse anhängen
            oSQLSplit.SQLWhere &= " AND ( " & Condition & " )"

            strSQLOutput = DataBlock.GetDataEngine.ReplaceFieldAndTableIDs(oSQLSplit.SQLOutputString, enSqlFlags.None)

            ' Two-dimensional result, rows by columns; Nothing skips all processing.
            Dim vTemp = DataBlock.GetDataEngine.GetListFromQuery(strSQLOutput)


            'Ausgabe der Kundenliste
            If Not vTemp Is Nothing Then

                'Initialisierungen
                Try
                    oProgress.ProgressMax = UBound(vTemp)
                    oProgress.Message = _T("Die automatische Wiedervorlage wird berechnet.")

                    'Daten einzeln abarbeiten
                    For lIndex As Integer = LBound(vTemp) To UBound(vTemp)
                        ' Incremented before the cancel check, so the cancelled row is still
                        ' counted.
                        oProgress.Increment()
                        If oProgress.UserTerminated Then Exit For

                        Dim oClaim As New clRowIdentifier(MakeText(vTemp(lIndex, 0)), MakeText(vTemp(lIndex, 1)), DataBlock.TableMap(TargetTableID))
                        Dim oProcess As New clProcess(DataBlock, ProcessID, oClaim, Nothing, False)
                        Dim oState = oProcess.CurrentStep.State
                        oState.Reason = Me.Reason
                        oState.RuleID = Me.ID
                        ' Saved before CheckAction so the check sees the reason and rule ID.
                        oState.Save()
                        oProcess.CheckAction(True)

                    Next lIndex

                Catch ex As Exception
                    Throw

                Finally
                    ' Runs on normal end, on cancel and when an exception propagates.
                    oProgress.Done()
                End Try


            End If
        End If
    End Sub
End Class
