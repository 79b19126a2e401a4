Public Class clExpressionHelper

    Public Class clExpressionHelperResult

        Public Property SQL As String
        Public Property Functions As String()
        Public Property InteractiveParameters As New List(Of clInteractiveParameter)
        Public Property Interactive As Boolean = False

        ''' <summary>
        ''' Ersetzt die Parameter-Platzhalter im SQL mit den in der ReportParamCache gespeicherten Werten
        ''' </summary>
        ''' <param name="oVBA">Das VBA-Objekt, welches den ReportParamCache enthält.</param>
        Friend Function GetProcessedSQL(oVBA As clVBA) As String
            Dim strSQL = Me.SQL

            For Each oParameter In Me.InteractiveParameters
                Dim strKey = oParameter.Key
                Dim objValue As Object = Nothing
                If oVBA.ReportParamCache IsNot Nothing AndAlso oVBA.ReportParamCache.ContainsKey(strKey, "") Then
                    objValue = oVBA.ReportParamCache.Item(strKey, Nothing)
                End If

                strSQL = Replace(strSQL, "@@" & Me.Functions(oParameter.ID) & "@@", Trim(objValue), StringComparison.OrdinalIgnoreCase)
            Next

            Return strSQL
        End Function

    End Class

    Public Class clInteractiveParameter
        Public Property Interactive As Boolean
        Public Property ControlType As String
        Public Property ID As Integer

        Public Property [Default] As String
        Public Property Message As String
        Public Property Key As String
        Public Property DataType As Integer
        Public Property ListTag As Object

    End Class

    Public Shared Function ProcessSQLAndShowDialog(oDataBlock As clDataBlock, oVBA As clVBA,
                                                    strTitle As String, ByRef strSQL As String,
                                                   Optional bNonInteractive As Boolean = False _
                                                    , Optional ParentWindow As clFormWrapper = Nothing) As String
        Dim oExpressionHelperResult = ProcessSQL(oVBA, strSQL, bNonInteractive)


        If oExpressionHelperResult.Interactive Then
            Dim _strSQL As String = strSQL
            Dim bIsDone As Boolean = False
            InvokeInMainThread(Sub()
                                   Try
                                       Using frmParameter As New frmParameter(oDataBlock, oVBA, _T("Abfrage-Parameter"))
                                           frmParameter.ShowAndProcessSQL(_strSQL, bNonInteractive, ParentWindow)
                                       End Using

                                   Catch ex As Exception
                                       LogException("clExpressionHelper.ProcessSQLAndShowDialog", ex)
                                   Finally
                                       bIsDone = True
                                   End Try
                               End Sub, False)

            While Not bIsDone
                Threading.Thread.Sleep(100)
            End While

            '' SQL zurückgeben
            strSQL = _strSQL
            Return strSQL
        Else
            Return oExpressionHelperResult.GetProcessedSQL(oVBA)
        End If

    End Function


    Public Shared Function ProcessSQL(oVBA As clVBA, strSQL As String, bNonInteractive As Boolean) As clExpressionHelperResult


        Dim arrFunctions() As String
        Dim oExpressionHelperResult As New clExpressionHelperResult

        arrFunctions = GetFunctionsFromSQL(strSQL).ToArray
        oExpressionHelperResult.Functions = arrFunctions

        For i As Integer = 0 To arrFunctions.Length - 1
            Dim strDefault As String = String.Empty
            Dim strFunction As String
            strFunction = arrFunctions(i)
            strFunction = strFunction.Trim

            Dim oInteractiveParameter As clInteractiveParameter

            oInteractiveParameter = ProcessExpression(oVBA, strSQL, bNonInteractive, strDefault, i, strFunction)

            If oInteractiveParameter IsNot Nothing Then
                oExpressionHelperResult.InteractiveParameters.Add(oInteractiveParameter)
                oExpressionHelperResult.Interactive = oExpressionHelperResult.Interactive OrElse oInteractiveParameter.Interactive
            End If

        Next

        oExpressionHelperResult.SQL = strSQL


        Return oExpressionHelperResult
    End Function

    Public Shared Function GetFunctionsFromSQL(strSQL As String) As List(Of String)
        Dim finalfunctions As New Dictionary(Of String, String)
        Dim FunctionStart As Integer
        Dim FunctionEnd As Integer
        Dim LineEnd As Integer
        Dim Function_ As String

        FunctionStart = InStr(1, strSQL, "@@")
        Do While FunctionStart > 0
            FunctionEnd = InStr(FunctionStart + 1, strSQL, "@@")
            LineEnd = InStr(FunctionStart + 1, strSQL, vbNewLine)
            If FunctionEnd = 0 Then Exit Do

            If FunctionEnd > 0 Then
                If FunctionEnd < LineEnd OrElse LineEnd = 0 Then
                    Function_ = Mid(strSQL, FunctionStart + 2, FunctionEnd - FunctionStart - 2)
                    If Not finalfunctions.ContainsKey(Function_) Then
                        finalfunctions.Add(Function_, Nothing)
                    End If
                End If
            End If

            FunctionStart = InStr(FunctionEnd + 2, strSQL, "@@")
        Loop

        Return New List(Of String)(finalfunctions.Keys)
    End Function

    Public Shared Function ProcessExpression(oVBA As clVBA, ByRef strSQL As String, bNonInteractive As Boolean, ByRef strDefault As String, i As Integer, strExpression As String) As clInteractiveParameter
        Dim strFunction As String = strExpression
        Dim strMyParamKey As String = strDefault

        If strFunction.StartsWithCI("vb.trim(") _
            AndAlso strFunction.EndsWith(")"c) Then
            ' vb.trim auflösen
            strFunction = strFunction.Substring(8, strFunction.Length - 9)
        End If

        ' Ist es eine vb.paraminputbox Funktion?

        Dim resultingInteractiveParameter As clInteractiveParameter = Nothing

        If strFunction.StartsWithCI("vb.paraminputbox") Then
            resultingInteractiveParameter = AddTextBoxToDialog(oVBA, strFunction, i, strDefault)
        ElseIf strFunction.StartsWithCI("vb.paramcombobox") Then
            resultingInteractiveParameter = AddComboBoxToDialog(oVBA, strFunction, i, strDefault)
        ElseIf strFunction.StartsWithCI("vb.paramsearchbox") Then
            resultingInteractiveParameter = AddSearchBoxToDialog(oVBA, strFunction, i, strDefault)
        Else
            ' Alle anderen VBA-Funktionen abarbeiten
            Dim strValue As String
            strValue = MakeText(oVBA.ExecuteLine(Trim(strExpression), bNonInteractive, Nothing))
            strSQL = Replace(strSQL, "@@" & strExpression & "@@", strValue, StringComparison.OrdinalIgnoreCase)
        End If

        If bNonInteractive AndAlso IsNotEmpty(strMyParamKey) Then
            resultingInteractiveParameter.Interactive = False


            strSQL = Replace(strSQL, "@@" & strExpression & "@@", strDefault, StringComparison.OrdinalIgnoreCase)

        End If

        strDefault = String.Empty

        Return resultingInteractiveParameter
    End Function

    Private Shared Function AddTextBoxToDialog(oVBA As clVBA, strFunction As String, nID As Integer, ByRef strDefault As String) As clInteractiveParameter

        Dim arrParameters() As Object

        arrParameters = oVBA.ExecuteLine("ReportParameterCache.MakeParameterArray" & strFunction.Substring(strFunction.IndexOf("("c)), False, Nothing)
        Dim nDataType As Integer? = MakeIntNullable(arrParameters(0))
        Dim strMessage As String = (arrParameters(1))
        If arrParameters.Length = 3 Then
            strDefault = CStr(arrParameters(2))
        End If

        If Not nDataType.HasValue Then nDataType = 1

        Dim strKey As String = "ParamInputBox:" & LCase(MakeText(nDataType) & ":" & strMessage)

        Dim resultingInteractiveParameter = New clInteractiveParameter With {
            .Interactive = oVBA.ReportParamCache Is Nothing OrElse Not oVBA.ReportParamCache.ContainsKey(strKey, ""),
            .ID = nID,
            .[Default] = strDefault,
            .DataType = nDataType.Value,
            .Message = strMessage,
            .Key = strKey,
            .ControlType = "TextBox"
        }

        If nDataType.Value > 0 Then
            strDefault = clDataEngine.GetSQLPart("", strDefault, True, enClause_Operator.Clause_Equals, nDataType.Value)
        End If

        Return resultingInteractiveParameter

    End Function

    Private Shared Function AddComboBoxToDialog(oVBA As clVBA, strFunction As String, nID As Integer, ByRef strDefault As String) As clInteractiveParameter

        Dim arrParameters() As Object

        arrParameters = oVBA.ExecuteLine("ReportParameterCache.MakeParameterArray" & strFunction.Substring(strFunction.IndexOf("("c)), False, Nothing)


        Dim strDatabasecode As String = (arrParameters(0))
        Dim strMessage As String = (arrParameters(1))
        Dim objListTag As Object = arrParameters(2)

        If arrParameters.Length = 4 Then
            strDefault = CStr(arrParameters(3))
        End If

        Dim strKey As String = "ParamComboBox:" & LCase(strDatabasecode & ":" & strMessage)

        Dim resultingInteractiveParameter = New clInteractiveParameter With {
            .Interactive = oVBA.ReportParamCache Is Nothing OrElse Not oVBA.ReportParamCache.ContainsKey(strKey, ""),
            .ID = nID,
            .[Default] = strDefault,
            .Message = strMessage,
            .ListTag = objListTag,
            .Key = strKey,
            .ControlType = "ComboBox"
        }




        Return resultingInteractiveParameter

    End Function


    Private Shared Function AddSearchBoxToDialog(oVBA As clVBA, strFunction As String, nID As Integer, ByRef strDefault As String) As clInteractiveParameter

        Dim arrParameters() As Object

        arrParameters = oVBA.ExecuteLine("ReportParameterCache.MakeParameterArray" & strFunction.Substring(strFunction.IndexOf("("c)), False, Nothing)


        Dim strDatabasecode As String = (arrParameters(0))
        Dim strMessage As String = (arrParameters(1))
        Dim objListTag As Object = CStr(arrParameters(2))

        If arrParameters.Length = 4 Then
            strDefault = CStr(arrParameters(3))
        End If

        Dim strKey As String = "ParamSearchBox:" & LCase(strDatabasecode & ":" & strMessage)


        Dim resultingInteractiveParameter = New clInteractiveParameter With {
            .Interactive = oVBA.ReportParamCache Is Nothing OrElse Not oVBA.ReportParamCache.ContainsKey(strKey, ""),
            .ID = nID,
            .[Default] = strDefault,
            .Message = strMessage,
            .ListTag = objListTag,
            .Key = strKey,
            .ControlType = "SearchBox"
        }


        Return resultingInteractiveParameter

    End Function

End Class
