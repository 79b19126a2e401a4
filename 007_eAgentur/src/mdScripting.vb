''' <summary>
''' Runs named procedures of stored scripts against business objects supplied by callers, and checks
''' stored script code without running it. Each public Run method fills a name-to-object map with
''' the objects the script may use. Several of them first fetch the script source from the data
''' engine by searching on strType and taking the first row. All of them then call
''' ExecuteCalculationScript, which gets a script instance, registers the objects plus the clVBA
''' helper under "vb", and runs the procedure, returning 0 on success, 1 on a script exception and 2
''' when there is no code. Script exceptions go to ShowScriptError, which can open the code center
''' at the failing line; CanRun and the two Check functions inspect code instead of running it.
''' </summary>
Module mdScripting

    ''' <summary>
    ''' Maps the name a script uses for an object to the object itself; ExecuteCalculationScript
    ''' registers every entry with the script. Because it is a Dictionary, adding the same name
    ''' twice throws, so each caller must use distinct keys.
    ''' </summary>
    Public Class clScriptingObjectCollection
        Inherits Dictionary(Of String, Object)

    End Class

    ''' <summary>
    ''' Shared runner for all Run methods. Only clScriptException is caught here; any other
    ''' exception from getting or running the script goes up to the caller. In every call in this
    ''' module, oDataBlock and DataBlock are the same object, and strType is used only to label
    ''' error messages.
    ''' </summary>
    Private Function ExecuteCalculationScript(oDataBlock As clDataBlock, strCode As String, strScriptName As String, strType As String, colObjects As clScriptingObjectCollection, oVBA As clVBA, DataBlock As clDataBlock) As Integer
        ' Empty code ends the run before any script instance is created: the user gets a message
        ' box and the caller gets 2.
        If MakeText(strCode) = "" Then
            MsgBox(_TF("Fehler: Script-Fehler bei der Ausführung von {0}: Script {1} nicht gefunden !", strScriptName, strType), vbOKOnly + vbExclamation)
            Return 2
        End If

        Try
            Dim oScript As mdBaseScripts.BaseScript
            Dim strScriptNameSpace As String = Nothing

            ' Füge die VBA-Oberfläche hinzu. Achtung: dies muss als letzter Schritt vor der Ausführung des Scripts gemacht werden!
            ' Da der Call, der die VBA-Implementierung setzt, selber in das Script geht. 

            If strScriptName.Contains(".") Then
                ' A qualified name is split at the dots, for example "Lib.Calc" gives namespace
                ' "Lib" and procedure "Calc". With "A.B.C", only "A" and "B" are used.
                strScriptNameSpace = strScriptName.Split("."c)(0)
                ' The reassignment changes only this ByVal copy, so the error label built in the
                ' Catch holds the unqualified procedure name.
                strScriptName = strScriptName.Split("."c)(1)
            End If
            oScript = ScriptManager.GetScriptInstance(oDataBlock, strCode, "mdScripting.ExecuteCalculationScript:" & strScriptName, strScriptNameSpace)

            ' Every caller-supplied object is registered before "vb", which keeps the required
            ' order of adding the VBA surface last.
            For Each pair In colObjects
                oScript.AddObject(pair.Key, pair.Value)
            Next

            oScript.AddObject("vb", oVBA)
            Dim start As Date = Date.Now
            oScript.Run(strScriptName)
        Catch ex As clScriptException
            ' The label passed on is strType and the procedure name joined by a dot;
            ' ShowScriptError splits it again to find the script in the code center.
            ShowScriptError(DataBlock, strCode, ex, strType & "." & strScriptName)
            Return 1
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Runs the "PreCalculation" procedure with a shaper built from the data block and the
    ''' mass-action runner, plus the list and contract. The procedure name doubles as the type, so
    ''' errors are labelled "PreCalculation.PreCalculation".
    ''' </summary>
    Public Function RunPreCalculation(strCode As String, clProvs As clMyProvCollection, clContr As clContract, oVBA As clVBA, DataBlock As clDataBlock, oProvRunner As mdProvision.clProvMassActionRunner) As Integer
        Dim colC As New Collection
        Dim colScriptObjs As New clScriptingObjectCollection
        Dim oShaper As New clProvShaper(DataBlock, oProvRunner)
        colScriptObjs.Add("oShaper", oShaper)
        colScriptObjs.Add("oProvisionListe", clProvs)
        colScriptObjs.Add("oVertrag", clContr)
        Return ExecuteCalculationScript(DataBlock, strCode, "PreCalculation", "PreCalculation", colScriptObjs, oVBA, DataBlock)
    End Function

    ''' <summary>
    ''' Runs "ProvCalculation" from caller-supplied code. The key date is wrapped in a clVariant
    ''' before it is handed to the script as "oStichtag", as the other Run methods also do.
    ''' </summary>
    Public Function RunProvCalculation(strCode As String, clProvs As clMyProvCollection, clContr As clContract, clProvTransactions As clMyCollection(Of clProvTransaction), dStichtag As Date, oVBA As clVBA, DataBlock As clDataBlock) As Integer
        Dim colScriptObjs As New clScriptingObjectCollection
        Dim clStichtag As New clVariant
        clStichtag.Value = dStichtag
        colScriptObjs.Add("oProvisionListe", clProvs)
        colScriptObjs.Add("oBuchungen", clProvTransactions)
        colScriptObjs.Add("oVertrag", clContr)
        colScriptObjs.Add("oStichtag", clStichtag)
        Return ExecuteCalculationScript(DataBlock, strCode, "ProvCalculation", "ProvCalculation", colScriptObjs, oVBA, DataBlock)
    End Function

    ''' <summary>
    ''' Loads its own code by searching column "33000" for strType and taking Text(1) of the first
    ''' row. If nothing matches, strCode stays Nothing and is passed on as it is.
    ''' </summary>
    Public Function RunProvTreeCalculation(strType As String, clProvs As clCarerTree, clProvTransactions As clMyCollection(Of clProvTransaction), dStichtag As Date, DataBlock As clDataBlock) As Integer
        Dim strCode As String = Nothing
        Dim oList As clDataEngine.clGetListData

        Dim colSearch As New Collection
        colSearch.Add(New String() {"33000", strType})
        oList = DataBlock.GetDataEngine.GetList(DataBlock, {"33000", "33001"}, Nothing, "", 100000, False, False, colSearch, Nothing, Nothing, 0)
        If Not oList Is Nothing Then
            If oList.Rows.Count > 0 Then
                strCode = oList.Rows.Item(0).Text(1)
            End If
        End If
        Dim clStichtag As New clVariant
        Dim colScriptObjs As New clScriptingObjectCollection
        ' Unlike most Run methods, this one builds its own clVBA instead of receiving one, tagged
        ' with this method's name.
        Dim oVBA = New clVBA(DataBlock, "mdScripting:RunProvTreeCalculation")

        clStichtag.Value = dStichtag
        colScriptObjs.Add("oProvTree", clProvs)
        colScriptObjs.Add("oBuchungen", clProvTransactions)
        colScriptObjs.Add("oStichtag", clStichtag)

        Return ExecuteCalculationScript(DataBlock, strCode, "ProvTreeCalculation", strType, colScriptObjs, oVBA, DataBlock)

    End Function

    ''' <summary>
    ''' Picks the procedure from whether a contract is given: with no contract it runs
    ''' "PostFondsCalculation", otherwise "FondsSollCalculation". The key date comes from oParams,
    ''' not from a separate argument.
    ''' </summary>
    Public Function RunSollCalculation(strCode As String, strType As String, oContract As clContract, oSollTransactions As clMyCollection(Of clSollTransaction), oDataBlock As clDataBlock, oVBA As clVBA, oParams As mdSollTransactions.clSollCalcMassActionRunner.SollCalcRunnerData.SollCalcRunnerDataDetail, Optional bTestMode As Boolean = False) As Integer
        Dim clStichtag As New clVariant
        Dim colScriptObjs As New clScriptingObjectCollection
        Try
            clStichtag.Value = oParams.Stichtag
            colScriptObjs.Add("oSollBuchungen", oSollTransactions)
            colScriptObjs.Add("oVertrag", oContract)
            colScriptObjs.Add("oStichtag", clStichtag)
            ' The test flag is stored as a boxed Boolean, so the script can read it like any other
            ' registered object.
            colScriptObjs.Add("bTestMode", bTestMode)
            Dim strScriptName As String
            If oContract Is Nothing Then
                strScriptName = "PostFondsCalculation"
            Else
                strScriptName = "FondsSollCalculation"
            End If
            ' The trace is set on the caller's clVBA before the run, so trace output is keyed by
            ' the chosen procedure name and type.
            oVBA.SetTraceFunction(strScriptName, strType)
            Return ExecuteCalculationScript(oDataBlock, strCode, strScriptName, strType, colScriptObjs, oVBA, oDataBlock)

        Catch ex As Exception
            ' Any exception that is not a clScriptException, including a null oParams or oVBA, is
            ' shown here. The method then falls through and returns 1, the same code as a script
            ' error.
            ShowError(ex, Nothing, True)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Looks up code in column "37000" by strType, takes the first row as the other lookups do, and
    ''' runs the "Promotion" procedure with the promotion list and the employee.
    ''' </summary>
    Public Function RunPromotionCalculation(strType As String, oPromos As clMyCollection(Of clPromotion), oCarer As clCarer, oVBA As clVBA, DataBlock As clDataBlock) As Integer
        Dim strCode As String = Nothing
        Dim oList As clDataEngine.clGetListData

        Dim colSearch As New Collection
        colSearch.Add(New String() {"37000", strType})
        oList = DataBlock.GetDataEngine.GetList(DataBlock, {"37000", "37001"}, Nothing, "", 100000, False, False, colSearch, Nothing, Nothing, 0)
        If Not oList Is Nothing Then
            If oList.Rows.Count > 0 Then
                strCode = oList.Rows.Item(0).Text(1)
            End If
        End If

        Dim colScriptObjs As New clScriptingObjectCollection

        colScriptObjs.Add("oBefoerderungen", oPromos)
        colScriptObjs.Add("oMitarbeiter", oCarer)

        Return ExecuteCalculationScript(DataBlock, strCode, "Promotion", strType, colScriptObjs, oVBA, DataBlock)

    End Function

    ''' <summary>
    ''' This overload and the next differ only in the element type of the transaction collection and
    ''' the name it gets in the script. Here it is "oBetreuerBuchungen"; in the next it is
    ''' "oAccountingTransactions". Overload resolution chooses between them by the generic argument.
    ''' </summary>
    Public Function RunProvCostCalculation(strType As String, strProcedureName As String, oCarer As clCarer, clProvTransactions As clMyCollection(Of clCarerTransaction), oCarerSum As clCarerSum, dStichtag As Date, oVBA As clVBA, DataBlock As clDataBlock) As Integer

        Dim strCode As String = Nothing
        Dim oList As clDataEngine.clGetListData

        Dim colSearch As New Collection
        Dim clStichtag As New clVariant
        Dim colScriptObjs As New clScriptingObjectCollection

        clStichtag.Value = dStichtag

        ' Unlike the fixed procedure names elsewhere, the procedure to run is chosen by the caller
        ' through strProcedureName.
        colSearch.Add(New String() {"59000", strType})
        oList = DataBlock.GetDataEngine.GetList(DataBlock, {"59000", "59800"}, Nothing, "", 100000, False, False, colSearch, Nothing, Nothing, 0)
        If Not oList Is Nothing Then
            If oList.Rows.Count > 0 Then
                strCode = oList.Rows.Item(0).Text(1)
            End If
        End If

        colScriptObjs.Add("oBetreuerBuchungen", clProvTransactions)
        colScriptObjs.Add("oBetreuer", oCarer)
        colScriptObjs.Add("oStichtag", clStichtag)
        colScriptObjs.Add("oSummen", oCarerSum)

        Return ExecuteCalculationScript(DataBlock, strCode, strProcedureName, strType, colScriptObjs, oVBA, DataBlock)
    End Function

    ''' <summary>
    ''' Works the same as the previous overload but gives the script accounting transactions; both
    ''' share the same code lookup.
    ''' </summary>
    Public Function RunProvCostCalculation(strType As String, strProcedureName As String, oCarer As clCarer, clAccountingTransaction As clMyCollection(Of clAccountingTransaction), oCarerSum As clCarerSum, dStichtag As Date, oVBA As clVBA, DataBlock As clDataBlock) As Integer

        Dim strCode As String = Nothing
        Dim oList As clDataEngine.clGetListData

        Dim colSearch As New Collection
        Dim clStichtag As New clVariant
        Dim colScriptObjs As New clScriptingObjectCollection

        clStichtag.Value = dStichtag

        colSearch.Add(New String() {"59000", strType})
        oList = DataBlock.GetDataEngine.GetList(DataBlock, {"59000", "59800"}, Nothing, "", 100000, False, False, colSearch, Nothing, Nothing, 0)
        If Not oList Is Nothing Then
            If oList.Rows.Count > 0 Then
                strCode = oList.Rows.Item(0).Text(1)
            End If
        End If

        colScriptObjs.Add("oAccountingTransactions", clAccountingTransaction)
        colScriptObjs.Add("oBetreuer", oCarer)
        colScriptObjs.Add("oStichtag", clStichtag)
        colScriptObjs.Add("oSummen", oCarerSum)

        Return ExecuteCalculationScript(DataBlock, strCode, strProcedureName, strType, colScriptObjs, oVBA, DataBlock)
    End Function

    ''' <summary>
    ''' Chooses the procedure from which arguments are Nothing: no split parts runs
    ''' "FondsImportFindContract"; parts but no contract runs "FondsImportCalculation2"; both run
    ''' "FondsImportCalculation" and also add "oVertrag".
    ''' </summary>
    Public Function RunFondsImportCode(strType As String, clContr As clContract, clImportTransaction As clAccountTransaction, clTransactionParts As clMyCollection(Of clSplitTransaction), oVBA As clVBA, DataBlock As clDataBlock) As Integer
        Dim colC As New Collection
        Dim colScriptObjs As New clScriptingObjectCollection
        Dim strScriptName As String
        Dim strCode As String = Nothing
        Dim oList As clDataEngine.clGetListData

        colC.Add(New String() {"62000", strType})
        oList = DataBlock.GetDataEngine.GetList(DataBlock, {"62000", "62001"}, Nothing, "", 100000, False, False, colC, Nothing, Nothing, 0)
        If Not oList Is Nothing Then
            If oList.Rows.Count > 0 Then
                strCode = oList.Rows.Item(0).Text(1)
            End If
        End If


        colScriptObjs.Add("oImportBuchung", clImportTransaction)
        ' "oSplitBuchungen" is registered even when it is Nothing, so the script always sees that
        ' name.
        colScriptObjs.Add("oSplitBuchungen", clTransactionParts)
        If clTransactionParts Is Nothing Then
            strScriptName = "FondsImportFindContract"
            ' The Like pattern is a plain substring test on the raw source. If the procedure name
            ' does not appear anywhere, 2 is returned quietly, with no message box; the last
            ' branch has no such check.
            If Not strCode Like "*" & strScriptName & "*" Then Return 2
        ElseIf clContr Is Nothing Then
            strScriptName = "FondsImportCalculation2"
            If Not strCode Like "*" & strScriptName & "*" Then Return 2
        Else
            colScriptObjs.Add("oVertrag", clContr)
            strScriptName = "FondsImportCalculation"
        End If
        Return ExecuteCalculationScript(DataBlock, strCode, strScriptName, strType, colScriptObjs, oVBA, DataBlock)
    End Function

    ''' <summary>
    ''' Uses the same code lookup as RunFondsImportCode but always runs "FondsImportSave" and hands
    ''' over the row identifiers of the saved postings as "oBuchungen".
    ''' </summary>
    Public Function RunFondsImportSaveCode(strType As String, clContr As clContract, clImportTransaction As clAccountTransaction, oBuchungen As List(Of clRowIdentifier), oVBA As clVBA, DataBlock As clDataBlock) As Integer
        Dim colC As New Collection
        Dim colScriptObjs As New clScriptingObjectCollection
        Dim strScriptName As String
        Dim strCode As String = Nothing
        Dim oList As clDataEngine.clGetListData

        colC.Add(New String() {"62000", strType})
        oList = DataBlock.GetDataEngine.GetList(DataBlock, {"62000", "62001"}, Nothing, "", 100000, False, False, colC, Nothing, Nothing, 0)
        If Not oList Is Nothing Then
            If oList.Rows.Count > 0 Then
                strCode = oList.Rows.Item(0).Text(1)
            End If
        End If

        colScriptObjs.Add("oImportBuchung", clImportTransaction)
        colScriptObjs.Add("oBuchungen", oBuchungen)
        colScriptObjs.Add("oVertrag", clContr)
        strScriptName = "FondsImportSave"
        Return ExecuteCalculationScript(DataBlock, strCode, strScriptName, strType, colScriptObjs, oVBA, DataBlock)
    End Function


    Public Sub ShowScriptError(DataBlock As clDataBlock, strCode As String, ex As clScriptException, strScriptName As String)
        ' With compiler-style errors, the first error's line builds an excerpt; otherwise only the
        ' exception text is shown.
        If ex.Errors.Length > 0 Then
            Dim lines As String() = strCode.Split(ControlChars.Lf)
            Dim errLine As Integer = ex.Errors(0).Line - 1
            Dim strCodeSnippet = ""

            For i As Integer = Max(0, errLine - 5) To Min(lines.GetUpperBound(0), errLine + 5)
                If i = errLine Then
                    strCodeSnippet &= ">>error>>"
                End If
                strCodeSnippet &= lines(i).Replace(vbTab, "    ")
            Next

            Dim strMsg As String = _TF("Fehler im Script {0}:", strScriptName) & vbNewLine
            strMsg &= ex.Errors(0).Message & vbNewLine & vbNewLine
            strMsg &= _T("Code Auszug:", Nothing) & vbNewLine
            strMsg &= strCodeSnippet
            ' The dialog headline prefers the inner exception's message. When ShowInfo returns
            ' 2000, the code center opens the script named before the first dot at the reported
            ' line.
            If ShowInfo(Nothing, _T("Scriptfehler", Nothing), _TF("Fehler im Script {0}", strScriptName), If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message), strMsg, {_T("Schließen", Nothing), _T("Codedatei im Codecenter anzeigen", Nothing)}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Error, False, -1, -1) = 2000 Then
                With frmCodeCenter.GetInstance
                    Dim arrScript = strScriptName.Split("."c)
                    .ShowScript(arrScript(0), ex.Errors(0).Line, Nothing)
                End With
            End If
        Else
            LogException("mdScripting.ShowScriptError", ex)
            If ShowInfo(Nothing, _T("Scriptfehler", Nothing), _TF("Fehler im Script {0}", strScriptName), If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message), ex.Message, {_T("Schließen", Nothing), _T("Codedatei im Codecenter anzeigen", Nothing)}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Error, False, -1, -1) = 2000 Then
                With frmCodeCenter.GetInstance
                    Dim arrScript = strScriptName.Split("."c)
                    ' With no line available, the code center is given -1 and the part after the
                    ' dot, for example "Std.FondsImportSave" becomes script "Std" and name
                    ' "FondsImportSave".
                    .ShowScript(arrScript(0), -1, If(arrScript.Length > 1, arrScript(1), Nothing))
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports whether strFunction seems to exist in strCode or in any of its imports. It is a text
    ''' search, not a parse, and any exception during import handling gives False.
    ''' </summary>
    Public Function CanRun(DataBlock As clDataBlock, strCode As String, strFunction As String) As Boolean
        Try
            If String.IsNullOrEmpty(strCode) Then Return False

            ' The name is prefixed with a space, so "Sub Calc" matches "Calc" but a name at the
            ' very start of the code, or right after a tab or line break, does not.
            If strCode.ContainsCI(" " & strFunction.ToLower) Then Return True

            Dim colImports As New Dictionary(Of String, clCodeItems.clCode)
            Dim oImportCode As New clCodeItems.clCode With {.Code = strCode, .Filled = True, .CodeType = "VB.NET"}
            ' Fills colImports with the code items that strCode imports, so the same text test can
            ' be repeated on each of them.
            mdScriptEngine.clScript.ProcessImports(DataBlock, oImportCode, colImports)

            For Each pair In colImports
                If pair.Value.Code.ContainsCI(" " & strFunction.ToLower) Then Return True
            Next
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Validates every VB.NET and C# code item and returns the ones whose validation threw a
    ''' clScriptException. Other exceptions are only logged, so those items are left out of the
    ''' result.
    ''' </summary>
    Public Function CheckCompleteCode(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing) As List(Of clCodeItems.clCode)
        Dim result As New List(Of clCodeItems.clCode)
        If Not oProgress Is Nothing Then oProgress.Message = _T("Lade alle Scripte", Nothing)
        Dim oCodeitems As New clCodeItems(oDataBlock, False, True, Nothing)
        ' The count is taken before the loop so that the progress maximum and the "(i/cnt)" text
        ' use the same total.
        Dim cnt = oCodeitems.Where(Function(oCodeItem) oCodeItem.CodeType = "VB.NET" OrElse oCodeItem.CodeType = "C#").Count
        If Not oProgress Is Nothing Then oProgress.ProgressMax += cnt
        Try
            Dim oValidator As clCodeValidator = New clScriptValidator
            Dim i As Integer = 1
            For Each oCodeitem In oCodeitems.Where(Function(oItem) oItem.CodeType = "VB.NET" OrElse oItem.CodeType = "C#")
                Try
                    ' Items with empty code still advance the progress by one, keeping the bar in
                    ' step with cnt.
                    If IsNotEmpty(oCodeitem.GetCode(oDataBlock, True)) Then
                        If Not oProgress Is Nothing Then oProgress.Increment(1, _TF("Überprüfe Script {0} ({1}/{2})", If(IsEmpty(oCodeitem.ClassName), oCodeitem.Identifier?.Key, oCodeitem.ClassName), i, cnt))
                        oValidator.ValidateCode(oDataBlock, oCodeitem.Code)
                    Else
                        If Not oProgress Is Nothing Then oProgress.Increment(1, "")
                    End If
                Catch ex As clScriptException
                    result.Add(oCodeitem)
                Catch ex As Exception
                    LogError("mdScripting:CheckCode", ex.Message, ex.StackTrace)
                End Try
                i += 1
                If Not oProgress Is Nothing Then
                    ' When the user cancels, Nothing is returned instead of the partial list, so
                    ' callers must check for Nothing.
                    If oProgress.UserTerminated Then Return Nothing
                End If
            Next
        Catch ex As Exception
            LogError("mdScripting:CheckCode", ex.Message, ex.StackTrace)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Checks all the java code on the web server. Returns a list of codeitems that are incorrect.
    ''' </summary>
    ''' <param name="oDataBlock">The data block of the client.</param>
    ''' <param name="oProgress">The Progress Indicator.</param>
    ''' <returns>List of codeitems that produced an error.</returns>
    Friend Function CheckCompleteJavaCodeOnMW(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing) As List(Of clCodeItems.clCode)
        ' Unlike CheckCompleteCode, any exception during the check marks the item as faulty here,
        ' not only script exceptions.
        Dim lstCodesWithErrors As List(Of clCodeItems.clCode) = New List(Of clCodeItems.clCode)
        If oProgress Is Nothing = False Then oProgress.Message = _T("Lade alle Scripte", Nothing)
        Dim oCodeitems As New clCodeItems(oDataBlock, False, True, Nothing)
        Dim cnt = oCodeitems.Where(Function(oCodeItem) oCodeItem.CodeType = "Java").Count
        If Not oProgress Is Nothing Then oProgress.ProgressMax += cnt
        Try
            Dim i As Integer = 1
            ' Each Java item with code is sent to CheckJavaCodeOnWebserver; an item counts as
            ' correct when that call returns without throwing.
            For Each oCodeitem In oCodeitems.Where(Function(oItem) oItem.CodeType = "Java")
                Try
                    If IsNotEmpty(oCodeitem.GetCode(oDataBlock, True)) Then
                        If Not oProgress Is Nothing Then oProgress.Increment(1, _TF("Überprüfe Script {0} ({1}/{2})", If(IsEmpty(oCodeitem.ClassName), oCodeitem.Identifier?.Key, oCodeitem.ClassName), i, cnt))
                        CheckJavaCodeOnWebserver(oCodeitem.Code)
                    Else
                        If Not oProgress Is Nothing Then oProgress.Increment(1, "")
                    End If
                Catch ex As Exception
                    lstCodesWithErrors.Add(oCodeitem)
                End Try
                i += 1
                If Not oProgress Is Nothing Then
                    ' Cancelling returns Nothing, as in CheckCompleteCode; the items found so far
                    ' are discarded.
                    If oProgress.UserTerminated Then Return Nothing
                End If
            Next
        Catch ex As Exception
            LogError("mdScripting:CheckCode", ex.Message, ex.StackTrace)
        End Try
        Return lstCodesWithErrors
    End Function

End Module
