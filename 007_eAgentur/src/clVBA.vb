' Exposes a broad script-facing surface over one clDataBlock, the block inherited from
' clManagedClass. It covers value conversion, query helpers, date and term arithmetic, parameter
' prompts, report printing and export, archiving, telephony, bank-account checks, nested script
' execution and web-login maintenance. Most members delegate to module functions or to DataBlock,
' so swapping the block with SetDataBlock redirects nearly everything at once. Three pieces of
' state are shared across members. The report parameter cache is read first and written back by
' the Param* prompts, so a repeated run replays earlier answers without dialogs. The
' module/function pair from SetTraceFunction labels every Trace entry. FetchData, when set, takes
' precedence over the data block in FieldValue. Query helpers come in two families: client-format
' text passed through ReplaceFieldAndTableIDs, and DbParameter overloads that send SQL as written.
Imports System.Data.Common
Imports System.Net
Imports System.Text
Imports mimevel.common.csharp
Imports mimevel.common.Exceptions
Imports mimevel.crypto


''' <summary> Wrapper-Klasse für VBA-Funktionalität
''' </summary>
Public Class clVBA
    Inherits clManagedClass

    ''' <summary>
    ''' Stays Nothing unless the second or the copy constructor supplies a cache. Every Param*
    ''' prompt and SetUserCanceledToReportParametersCache test for Nothing first. Without a cache,
    ''' answers are not remembered between calls and a cancellation leaves no marker.
    ''' </summary>
    Private moReportParameterCache As mdReport.ReportParameterCache = Nothing

    ''' <summary>
    ''' Label set at construction and copied by the copy constructor; ExecuteScript gives the
    ''' instance it hands to a script the label "clVBA:ExecuteScript".
    ''' </summary>
    Public Creator As String

    ''' <summary>
    ''' Per-instance string utility that scripts can reach as a member; Trim and SoundEX below call
    ''' shared members of clStrUtil rather than this instance.
    ''' </summary>
    Public str As New clStrUtil

    ''' <summary>
    ''' When assigned, FieldValue sends every field lookup through this delegate instead of the data
    ''' block, and FieldValueSQL therefore renders values from the same source; the copy constructor
    ''' does not carry it over.
    ''' </summary>
    Public Property FetchData As mdBaseScripts.BaseScript.FetchDataDelegate

    ''' <summary>
    ''' Creates an instance without a parameter cache, so prompts made through it are not replayed
    ''' or recorded.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strCreator As String)
        MyBase.New(DataBlock)

        Creator = strCreator
    End Sub

    ''' <summary>
    ''' Creates an instance that shares a caller's parameter cache; ExecuteScript uses this form so
    ''' a nested script prompts into the same cache as its caller.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strCreator As String, ByVal oParameterCache As mdReport.ReportParameterCache)
        MyBase.New(DataBlock)

        Creator = strCreator
        moReportParameterCache = oParameterCache
    End Sub

    ''' <summary>
    ''' Copy constructor: takes the source's data block, v1 value, parameter cache and creator.
    ''' Calling SetTraceFunction with the source's trace pair both copies that context and writes an
    ''' entry to the trace log immediately.
    ''' </summary>
    Public Sub New(ByVal oVBA As clVBA)
        MyBase.New(oVBA.DataBlock)

        Me.mV1 = oVBA.mV1
        moReportParameterCache = oVBA.moReportParameterCache
        Creator = oVBA.Creator
        SetTraceFunction(oVBA.mstrModule, oVBA.mstrFunction)
    End Sub

    ''' <summary>
    ''' Returns the database description held by the current data block's engine; it follows the
    ''' block, so after SetDataBlock it reports the new one.
    ''' </summary>
    Public Function DB() As clDataEngine.stuctDBInfo
        Return DataBlock.DataEngine.DBInfo
    End Function

    ''' <summary>
    ''' Untyped backing field for v1, a free slot through which scripts can hand a value around; the
    ''' copy constructor copies it across.
    ''' </summary>
    Private mV1
    Public Property v1() As Object
        Get
            Return mV1
        End Get
        Set(ByVal vNewValue As Object)
            mV1 = vNewValue
        End Set
    End Property

    Public Function DebugMode() As Boolean
        DebugMode = mdTools.DebugMode(True)
    End Function

    ''' <summary>
    ''' The debugger attributes hide this wrapper from stepping, so a break requested by a script is
    ''' shown at the script's call site rather than inside this method.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()>
    <System.Diagnostics.DebuggerNonUserCode()>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Sub DebugBreak()
        mdTools.DebugBreak()
    End Sub

    ''' <summary>
    ''' Returns a new wrapper bound to this instance on each call; wrappers obtained earlier keep
    ''' pointing at the same clVBA.
    ''' </summary>
    Public Function GetScriptWrapper() As clVBAScriptWrapper
        Return New clVBAScriptWrapper(Me)
    End Function


    Public Function ToBool(ByVal v As Object) As Boolean
        Return MakeBool(v)
    End Function

    Public Function ToDouble(ByVal v As Object, Optional locale As Object = Nothing) As Double
        Return MakeDouble(v, locale)
    End Function

    Public Function ToLong(ByVal v As Object) As Long
        Return MakeLong(v)
    End Function

    Public Function ToInt(ByVal v As Object) As Integer
        Return MakeInt(v)
    End Function

    Public Function ToDecimal(ByVal v As Object) As Decimal
        Return MakeDecimal(v, Nothing)
    End Function

    ''' <summary>
    ''' Numeric patterns are detected by the presence of "#" or "0" anywhere in strFormat. For
    ''' those, DBNull and Nothing are replaced by 0 before formatting, so Format(Nothing,
    ''' "#,##0.00") produces a formatted zero instead of passing Null on. Other patterns hand Null
    ''' values through to mdToolsPrivate.Format unchanged.
    ''' </summary>
    Public Function Format(ByVal vValue As Object, ByVal strFormat As String, Optional ByVal strLocale As String = Nothing) As String
        '2023-11-29: Force Nullvalue on numeric values
        If strFormat.Contains("#") OrElse strFormat.Contains("0") Then
            If IsDBNull(vValue) OrElse vValue Is Nothing Then
                vValue = 0
            End If
        End If

        Format = mdToolsPrivate.Format(vValue, strFormat, strLocale)
    End Function


    ''' <summary> Leere Strings durch Nothings ersetzen.
    ''' </summary>
    Public Function Trim(ByVal str) As String
        ' IsValidDate, SoundEX and the SEPA checks call this Trim so blank input reaches them as
        ' Nothing rather than as an empty or whitespace string.
        Return clStrUtil.Trim(str)
    End Function


    ''' <summary> Statt IIF(bCondition, vTrue, vFalse)
    ''' </summary>
    Public Function IIF(Of T)(ByVal bYesNo As Boolean, ByVal vTrue As T, Optional ByVal vFalse As T = Nothing) As T
        ' Typed alternative to VB's IIf: the result keeps type T without boxing. The caller still
        ' evaluates both arguments before the call. An omitted vFalse is the default of T, so
        ' IIF(False, 5) returns 0.
        If bYesNo Then
            Return vTrue
        End If

        Return vFalse
    End Function


    Public Function Max(Of T As IComparable)(ByVal o1 As T, ByVal o2 As T) As T
        ' Returns o1 on a tie, so Max(a, b) with equal values yields a. CompareTo is called on o2,
        ' so o2 must not be Nothing for reference types, while o1 may be.
        If o2.CompareTo(o1) > 0 Then Return o2
        Return o1
    End Function

    Public Function Min(Of T As IComparable)(ByVal o1 As T, ByVal o2 As T) As T
        ' Mirror of Max: o1 wins a tie, and o2 must not be Nothing because its CompareTo is
        ' invoked.
        If o2.CompareTo(o1) < 0 Then Return o2
        Return o1
    End Function


    ''' <summary>
    ''' Trace context: every Trace call stamps its entry with this module and function until
    ''' SetTraceFunction replaces them; the copy constructor carries them to the new instance.
    ''' </summary>
    Private mstrModule As String
    Private mstrFunction As String

    Public Sub SetTraceFunction(ByVal strModule As String, ByVal strFunction As String)
        mstrModule = strModule
        mstrFunction = strFunction

        ' Logs the entry point at once, so the trace shows where a script entered before any of
        ' its own messages.
        Trace(strModule & " " & strFunction)
    End Sub

    Public Sub Trace(ByVal arg1 As String, Optional ByVal arg2 As String = "")
        ' arg2 defaults to an empty string, so one-argument calls still pass a defined second
        ' value to ScriptTrace.
        mdTracer.ScriptTrace(mstrModule, mstrFunction, arg1, arg2)
    End Sub

    Public Function Val(ByVal varg)
        ' Inputs judged bad by IsBad, and any exception from Microsoft.VisualBasic.Val, yield 0.
        ' Val reads the leading numeric part and skips spaces, so "12abc" gives 12 and " 1 2"
        ' gives 12. The result is returned as Object holding a Double.
        If Not IsBad(varg) Then
            Try
                Return Microsoft.VisualBasic.Val(varg)
            Catch
            End Try
        End If

        Return 0
    End Function


    ''' <summary>
    ''' Sentinel defaults that mark an optional argument as not passed: IsOneOf uses them for unused
    ''' candidate slots and ExecuteScript2 uses the string one to find trailing omitted arguments.
    ''' </summary>
    Protected Const cstrDummy As String = "__MISSING_PARAMETER__"
    Protected Const cnDummy As Integer = Integer.MaxValue

    ''' <summary>
    ''' Selektriert einen SQL Wert </summary>
    ''' <param name="strFieldID">Der Feldkey der Feld, der Bearbeitet werden soll.</param>
    ''' <param name="lFunction">enDomFunction, welche GruppFunktion benutzt werden soll. (DOMMax, DOMMin, DOMSum, DOMFist, DOMCount)</param>
    ''' <param name="strWhere">WhereStatement of Part in Client-format.</param>
    ''' <param name="defaultValue">Dieser Wert wird zurückgegeben, wenn die Funktion einen Error generiert.</param>
    ''' <returns>result of the operation</returns>
    Public Function DOM(ByVal strFieldID As String, ByVal lFunction As enDOMFunction, ByVal strWhere As Object, Optional defaultValue As Object = Nothing, Optional bThrowErrors As Boolean = True, Optional strSortFieldID As String = Nothing) As Object
        ' The sort field is passed to GetDom_int before the where argument, so the parameter order
        ' here differs from the engine call. strWhere follows the client
        ' "fieldID,value&fieldID,value" form shown in GetProvision and GetBICForBankCode.
        DOM = clDataEngine.GetDom_int(DataBlock, strFieldID, lFunction, strSortFieldID, strWhere, defaultValue, bThrowErrors)
    End Function




    ''' <summary>Selektiert eine Liste aus einem beliebigen SQL Statement (Achtung macht keinen Check)
    ''' </summary>
    ''' <param name="oQuery">Ein SQL Query</param>
    ''' <param name="bUseCache">Shall we use the Cache</param>
    ''' <returns>String Array</returns>
    ''' <remarks></remarks>
    Public Function GetListFromQuery(ByVal oQuery As String, Optional bUseCache As Boolean = True, Optional bThrowErrors As Boolean = True) As Object(,)
        ' Client-format query: field and table IDs are translated by ReplaceFieldAndTableIDs first
        ' and caching is on by default. Callers in this class index the array as (row, column) and
        ' treat a Nothing result as no rows.
        Return DataBlock.DataEngine.GetListFromQuery(DataBlock.DataEngine.ReplaceFieldAndTableIDs(oQuery), bUseCache, , , bThrowErrors)
    End Function

    ''' <summary>
    ''' Parameterized form: the SQL goes to the engine as written, without ID replacement and with
    ''' caching switched off.
    ''' </summary>
    Public Function GetListFromQuery(ByVal strSQL As String, ByVal ParamArray arrParams() As DbParameter) As Object(,)
        Return DataBlock.DataEngine.GetListFromQuery(strSQL, False, arrParams:=arrParams)
    End Function

    ''' <summary>
    ''' Parameterized form that lets the caller choose caching and whether engine errors are thrown;
    ''' the SQL is also used as written.
    ''' </summary>
    Public Function GetListFromQuery(ByVal strSQL As String, bUseCache As Boolean, bThrowErrors As Boolean, ByVal ParamArray arrParams() As DbParameter) As Object(,)
        Return DataBlock.DataEngine.GetListFromQuery(strSQL, bUseCache, arrParams:=arrParams, bThrowExceptions:=bThrowErrors)
    End Function

    Public Function GetDataTableFromQuery(strQuery As String) As DataTable
        ' Translation happens here, so the engine receives plain SQL.
        Dim sSQL As String = DataBlock.DataEngine.ReplaceFieldAndTableIDs(strQuery)

        Return DataBlock.DataEngine.GetDataTableFromQuery(sSQL)
    End Function

    Public Function GetDataTableFromQuery(ByVal strSQL As String, ByVal ParamArray arrParams() As DbParameter) As DataTable
        ' Bypasses the data engine and runs through the execution layer, so neither translation
        ' nor engine caching applies.
        Return DataBlock.ExecLayer.ExecuteDataTable(strSQL, arrParams)
    End Function

    Public Function GetRowDataFromQuery(strQuery As String) As clRowData
        ' Client-format query returning a clRowData built by the engine after ID translation.
        Return DataBlock.DataEngine.GetRowDataFromQuery(DataBlock.DataEngine.ReplaceFieldAndTableIDs(strQuery))
    End Function

    ''' <summary>
    ''' Wert aus einer SQL-Query holen
    ''' </summary>
    ''' <param name="oQuery">die Query in der Clientform</param>
    ''' <returns>Wert</returns>
    ''' <remarks></remarks>
    Public Function GetValueFromQuery(ByVal oQuery As String, Optional bUseCache As Boolean = True) As Object
        ' Client-format scalar query, cached by default.
        Return DataBlock.DataEngine.GetValueFromQuery(DataBlock.DataEngine.ReplaceFieldAndTableIDs(oQuery), bUseCache)
    End Function

    Public Function GetValueFromQuery(Of T)(ByVal oQuery As String, Optional bUseCache As Boolean = True, Optional bThrowErrors As Boolean = True) As T
        ' The engine's Object result is converted to T on return, so a value that cannot become T
        ' raises an InvalidCastException there rather than inside the engine.
        Return DataBlock.DataEngine.GetValueFromQuery(DataBlock.DataEngine.ReplaceFieldAndTableIDs(oQuery), bUseCache, , bThrowErrors)
    End Function

    Public Function GetValueFromQuery(ByVal strSQL As String, ByVal ParamArray arrParams() As DbParameter) As Object
        ' Parameterized scalar query sent straight to the execution layer without translation or
        ' engine caching.
        Return DataBlock.ExecLayer.ExecuteScalar(strSQL, arrParams)
    End Function

    Public Function GetValueFromQuery(Of T)(ByVal strSQL As String, ByVal bThrowErrors As Boolean, ByVal ParamArray arrParams() As DbParameter) As T
        ' Same as the previous overload, with bThrowErrors forwarded to ExecuteScalar and the
        ' result converted to T on return.
        Return DataBlock.ExecLayer.ExecuteScalar(strSQL, arrParams, , bThrowErrors)
    End Function

    Public Function GetValueFromQuery(ByVal oQuery As String, bUseCache As Boolean, ByVal ParamArray arrParams() As DbParameter) As Object
        ' Client-format text with parameters: the text is translated first and then run with the
        ' given parameters and cache choice.
        Return DataBlock.DataEngine.GetValueFromQuery(DataBlock.DataEngine.ReplaceFieldAndTableIDs(oQuery), bUseCache, arrParams)
    End Function

    ''' <summary>
    ''' Reads one value from a lookup table. It selects field strField where field 73679 equals
    ''' strGroup and field 73801 equals strKey, and returns the first row's first column as text.
    ''' With no match it returns strKey when bReturnDefaultValue is set, so Lookup("G", "K", , True)
    ''' gives "K"; otherwise it returns an empty string. No sort order is set, so with several
    ''' matches the first row the engine delivers wins.
    ''' </summary>
    Public Function Lookup(ByVal strGroup As String, ByVal strKey As String, Optional ByVal strField As String = "73802", Optional bReturnDefaultValue As Boolean = False) As String
        Dim sq As New clSQLQueryNew
        sq.From.Table = xtbl.LL.Table
        sq.Fields.Add(mdGlobals.FieldMap(strField))
        sq.Where.AddSimplePart(New clRowData.clFieldData("73679", strGroup))
        sq.Where.AddSimplePart(New clRowData.clFieldData("73801", strKey))
        Dim oGetList As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetListNew(sq)

        If oGetList IsNot Nothing AndAlso oGetList.Rows.Count > 0 Then
            Return MakeText(oGetList.Rows(0).RawData(0))
        Else
            If bReturnDefaultValue Then
                Return strKey
            End If
            Return String.Empty
        End If
    End Function

    ''' <summary> Wochenzahl für datum
    ''' </summary>
    Public Function GetWeek(ByVal dDate) As Integer
        ' Assigning to a Date converts the untyped argument, so a string must parse as a date or
        ' the assignment throws. Only the week number from WeekYear is returned to the script.
        Dim dStart As Date = dDate
        Dim nYear As Integer = 0
        Return mdDate.WeekYear(dStart, nYear)
    End Function

    ''' <summary> IsValidDate wrapper
    ''' </summary>
    Public Function IsValidDate(ByVal dDate) As Boolean
        ' Trimming first means a blank string is judged as Nothing by mdDate.IsValidDate.
        Return mdDate.IsValidDate(Trim(dDate))
    End Function

    ''' <summary> Alter berechnen
    ''' </summary>
    Public Function GetAge(ByVal dBirth As Date, Optional ByVal dReference As Nullable(Of Date) = Nothing) As Integer
        ' An omitted reference date is passed on as Nothing, and mdDate.GetAge decides what it
        ' stands for.
        Return mdDate.GetAge(dBirth, dReference)
    End Function

    ''' <summary> Datum hinzuaddieren abhängig von Konvention
    ''' </summary>
    Public Function DateDiffForFondsCalc(ByVal dDate1 As Date, ByVal dDate2 As Date, ByVal lMethod As mdFondsCalc.enGewinnCalcMode) As Integer
        ' This two-date form reuses dDate1 as both booking date and period start. Mode
        ' enDaily360_2 needs a distinct period start, so it is rejected here with a message
        ' pointing to the four-date overload.
        If lMethod = mdFondsCalc.enGewinnCalcMode.enDaily360_2 Then
            Throw New MimevelException(
                "DateDiffForFondsCalc: Methode 360_2 benötigt ein separates Startdatum als zusätzlichen" +
                " Parameter (siehe Funktion mit andere Signatur).")
        End If

        Return mdDate.DateDiffForFondsCalc(dDate1, dDate1, dDate2, lMethod)
    End Function

    Public Function DateDiffForFondsCalc(ByVal dDateBuchung As Date, ByVal dDatePeriodeStart As Date, ByVal dDatePeriodeEnde As Date, ByVal lMethod As mdFondsCalc.enGewinnCalcMode) As Integer
        ' Full form: booking date and period start are separate, so every calculation mode is
        ' accepted.
        Return mdDate.DateDiffForFondsCalc(dDateBuchung, dDatePeriodeStart, dDatePeriodeEnde, lMethod)
    End Function

    ''' <summary>
    ''' Overridable, and NullDate calls it through Me, so a subclass that overrides ShiftDate
    ''' changes NullDate as well.
    ''' </summary>
    Public Overridable Function ShiftDate(ByVal dDate As Object, Optional ByVal nShift As Integer = 0) As Date
        Return mdDate.ShiftDate(dDate, nShift)
    End Function

    Public ReadOnly Property NullDate() As Date
        Get
            ' NullDate is whatever mdDate.ShiftDate returns for a Nothing date with no shift.
            Return Me.ShiftDate(Nothing, 0)
        End Get
    End Property

    Public Function ShiftDateM(ByVal dDate As Object, Optional ByVal nShift As Integer = 0) As Date
        ' Month-based counterpart of ShiftDate; the step size and any day clamping come from
        ' mdDate.ShiftDateByMonth.
        Return mdDate.ShiftDateByMonth(dDate, nShift)
    End Function

    Public Function ShiftTerm(ByVal dDate As Object, ByVal nTermType As clCalcTerms.enCalcTermTypes, Optional ByVal nShift As Integer = 0) As clCalcTerms
        ' A missing or invalid date falls back to today. For example, ShiftTerm("", type, 1)
        ' builds the term from Date.Today shifted by 1.
        Return New clCalcTerms(nTermType, If(IsValidDate(dDate), CType(dDate, Date), Date.Today), nShift)
    End Function
    Public Function ShiftTerm(Optional ByVal oTerm As clCalcTerms = Nothing, Optional ByVal nShift As Integer = 0) As clCalcTerms
        ' mdToolsPrivate.IIf is an ordinary function, so CurrentCalcTerm is read even when oTerm
        ' is given. The result is a new clCalcTerms, and the passed term is not modified.
        Return New clCalcTerms(mdToolsPrivate.IIf(oTerm Is Nothing, mdGlobals.CurrentCalcTerm, oTerm), nShift)
    End Function


    Public Function GetProvision(ByVal strVertragsNr As String, ByVal strProduktName As String, ByVal strBeNr As String, ByVal strProvType As String) As clProvision
        ' Builds the client where string from four field/value pairs. For example, ("V1", "P",
        ' "B", "T") becomes "30620,V1&30720,P&30650,B&30633,T".
        Dim strSearch As String = "30620," & strVertragsNr & "&30720," & strProduktName & "&30650," & strBeNr & "&30633," & strProvType

        ' Looks up field 30000 of the first matching record with "" as fallback. Trim turns a
        ' blank result into Nothing, so IsNotEmpty rejects both the fallback and an empty key.
        Dim strResult As String = clStrUtil.Trim(DOM("30000", enDOMFunction.DOMFirst, strSearch, ""))

        If IsNotEmpty(strResult) Then
            ' Found: the row is loaded from the table in xtbl.PV under that table's default owner
            ' and wrapped in a clProvision.
            Return New clProvision(Me.DataBlock, Me.DataBlock.GetRow(New clRowIdentifier(strResult, xtbl.PV.Table.DefaultOwner, xtbl.PV.Table), True, False))
        Else
            ' Not found: an unsaved provision is returned, prefilled with the four search values,
            ' so callers can fill it in and store it.
            Dim oProvision As clProvision = New clProvision(Me.DataBlock)
            oProvision.ProduktName = strProduktName
            oProvision.VertragsNr = strVertragsNr
            oProvision.BetreuerNr = strBeNr
            oProvision.ProvType = strProvType

            Return oProvision
        End If
    End Function

    ''' <summary>
    ''' GetHolding, GetContract and GetFonds build a fresh object on every call; nothing is cached
    ''' between calls.
    ''' </summary>
    Public Function GetHolding(ByVal strBetNr As String, ByVal strOwner As String) As clHolding
        Return New clHolding(Me.DataBlock, strBetNr, strOwner)
    End Function

    Public Function GetContract(ByVal strVertragsNr As String, ByVal strOwner As String) As clContract
        Return New clContract(Me.DataBlock, strVertragsNr, strOwner)
    End Function

    Public Function GetFonds(ByVal strProductName As String) As clFonds
        Return New clFonds(Me.DataBlock, strProductName)
    End Function

    ''' <summary> Den UserCanceled Marker im Parameter-Cache setzen, wenn die Abfrage abgebrochen wurde.
    ''' </summary>
    Friend Sub SetUserCanceledToReportParametersCache()
        ' Records a cancelled prompt under key "UserCanceled" with an empty section and value
        ' True. Without a cache the call does nothing. The combo box, search box and custom-form
        ' prompts call it when the user cancels.
        If moReportParameterCache IsNot Nothing Then moReportParameterCache.Add("UserCanceled", "", True)
    End Sub


    Public Function ParamInputBox(Optional lType As Integer = 1, Optional strMessage As String = "", Optional strDefault As String = "") As Object
        ' Cache key: the prefix stays as written and the type and message are lowercased, so lType
        ' 1 with message "Kunde" gives "ParamInputBox:1:kunde" with an empty section.
        Dim strKey As String = "ParamInputBox:" & LCase$(MakeText(lType) & ":" & strMessage)
        Dim strSection As String = ""

        Dim vResult As Object = Nothing
        ' Order of precedence: a cached answer wins; otherwise a dialog appears in interactive
        ' mode or when no usable default exists; otherwise the default is taken silently.
        If moReportParameterCache IsNot Nothing AndAlso moReportParameterCache.ContainsKey(strKey, strSection) Then
            vResult = moReportParameterCache.Item(strKey, strSection)
        ElseIf mdGlobals.InteractiveMode OrElse IsBad(strDefault) Then
            Dim strText As String = MakeText(strDefault)
            ' Cancelling leaves vResult as Nothing, and that Nothing is what the next line stores
            ' in the cache.
            If mdTools.TextInputBox(String.Empty, strMessage, strText) = DialogResult.OK Then
                vResult = strText
            End If

            If moReportParameterCache IsNot Nothing Then moReportParameterCache.Add(strKey, strSection, vResult)
        Else
            vResult = strDefault
        End If

        ' lType 0 returns the raw text. Any other value turns the answer into an SQL equals
        ' fragment via GetSQLPart, with lType passed as its type argument.
        If lType = 0 Then
            Return MakeText(vResult)
        Else
            Return clDataEngine.GetSQLPart("", vResult, True, mdPublicEnums.enClause_Operator.Clause_Equals, lType)
        End If
    End Function


    Public Function ParamComboBox(strCaption As String, strLabel As String, strComboListTag As String, Optional strDefault As String = "")
        ' Tag variant: the list tag serves both as dialog source and as cache section, so the same
        ' caption and label over different lists are cached separately.
        Return ParamComboBox_int(strCaption, strLabel, strComboListTag, strComboListTag, frmComboBoxBox.enComboBoxData.enIsTag, strDefault)
    End Function

    Public Function ParamComboBox(strCaption As String, strLabel As String, ByVal arrData() As String, Optional strDefault As String = "")
        ' Array variant: the items joined with "|" form the cache section, so {"A","B"} is cached
        ' under section "A|B" and a changed item list asks again.
        Return ParamComboBox_int(strCaption, strLabel, Join(arrData, "|"), arrData, frmComboBoxBox.enComboBoxData.enIsArray, strDefault)
    End Function


    ''' <summary>
    ''' Shared body of the combo-box prompts. The key is built from caption and label. A cancelled
    ''' dialog yields Nothing, sets the UserCanceled marker, and that Nothing is cached. A
    ''' non-interactive call with a non-empty default returns the default without a dialog.
    ''' </summary>
    Private Function ParamComboBox_int(strCaption As String, strLabel As String, strSection As String, ByVal oComboList As Object, nType As frmComboBoxBox.enComboBoxData, strDefault As String)
        Dim strResult As String = ""
        Dim strKey As String = "ParamComboBox:" & LCase$(strCaption & ":" & strLabel)

        If moReportParameterCache IsNot Nothing AndAlso moReportParameterCache.ContainsKey(strKey, strSection) Then
            strResult = MakeText(moReportParameterCache.Item(strKey, strSection))
        ElseIf mdGlobals.InteractiveMode Or strDefault = "" Then
            Dim obj As frmComboBoxBox = New frmComboBoxBox(Me.DataBlock)

            If Not obj.Ask(_T(strCaption), strLabel, oComboList, strDefault, strResult, nType) Then
                strResult = Nothing
                SetUserCanceledToReportParametersCache()
            End If

            If moReportParameterCache IsNot Nothing Then moReportParameterCache.Add(strKey, strSection, strResult)
        Else
            strResult = strDefault
        End If

        Return strResult
    End Function


    ''' <summary>
    ''' No cache is consulted, so this list dialog appears on every call and returns the identifier
    ''' chosen there.
    ''' </summary>
    Public Function ParamList(ByVal strCaption As String, ByVal strListTag As String, Optional ByVal ri As clRowIdentifier = Nothing) As clRowIdentifier
        Dim objList As New frmDataGridBox(DataBlock)
        Return objList.Ask(_T(strCaption), strListTag, ri, Nothing)
    End Function


    Public Function ParamCustomForm(ByVal strCustomFormName As String, ByVal strControlName As String, Optional ByVal strDefault As String = "", Optional ByVal strInitTag As String = "", Optional oAdditionalData As Object = Nothing) As Object
        ' The key pattern "ParamCustomForm:form:control" matches what the loop below stores for
        ' every control. A later call for another control of the same form and init tag is
        ' therefore answered from the cache without a second dialog.
        Dim strKey As String = "ParamCustomForm:" & LCase$(strCustomFormName & ":" & strControlName)
        Dim strSection As String = strInitTag

        ' Starts as "" rather than Nothing, so a control name missing from the form's data yields
        ' an empty string.
        Dim vResult As Object = ""
        If moReportParameterCache IsNot Nothing AndAlso moReportParameterCache.ContainsKey(strKey, strSection) Then
            vResult = moReportParameterCache.Item(strKey, strSection)
        ElseIf mdGlobals.InteractiveMode Or strDefault = "" Then
            Dim obj As New frmCustomFormDialog(DataBlock, strCustomFormName, _T("Abfrage-Parameter"), strInitTag, False, False, Nothing, False, False)

            ' The control-data dictionary is taken from the form before it is shown and read again
            ' after ShowAndFill.
            Dim PCPDict As Dictionary(Of String, Object) = obj.GetControlData

            If oAdditionalData IsNot Nothing Then obj.Tag = oAdditionalData

            ' Fixed border and no control box, so the dialog can only be left through its own
            ' buttons.
            obj.FormBorderStyle = FormBorderStyle.FixedDialog
            obj.ControlBox = False

            ' A cancel sets the UserCanceled marker, but the loop below still reads and caches the
            ' control values.
            If obj.ShowAndFill(Nothing, True) = DialogResult.Cancel Then
                SetUserCanceledToReportParametersCache()
            End If

            For Each vKey As String In PCPDict.Keys
                ' Control names are matched with EqualsCI, so the caller's spelling of
                ' strControlName may differ in case from the form's key.
                If vKey.EqualsCI(strControlName) Then
                    vResult = PCPDict(vKey)
                End If

                If moReportParameterCache IsNot Nothing Then moReportParameterCache.Add("ParamCustomForm:" & LCase$(strCustomFormName & ":" & vKey), strSection, PCPDict(vKey))

            Next
        Else
            vResult = strDefault
        End If

        Return vResult
    End Function

    Public Function ParamSearchBox(ByVal strCaption As String, ByVal strLabel As String, ByVal strSearchboxListTag As String, Optional ByVal strDefaultKey As String = "") As String
        ' The search-box list tag doubles as cache section, as with the tag variant of
        ' ParamComboBox.
        Return ParamSearchBox_Int(strCaption, strLabel, strSearchboxListTag, strSearchboxListTag, strDefaultKey)
    End Function

    ''' <summary>
    ''' Follows the same cache, dialog and default order as ParamComboBox_int, but shows the
    ''' search-box style. A cancel yields Nothing plus the UserCanceled marker.
    ''' </summary>
    Public Function ParamSearchBox_Int(ByVal strCaption As String, ByVal strLabel As String, ByVal strSection As String, ByVal strSearchboxListTag As String, Optional ByVal strDefaultKey As String = "") As String
        Dim strResult As String = ""
        Dim strKey As String = "ParamSearchBox:" & LCase$(strCaption & ":" & strLabel)

        If moReportParameterCache IsNot Nothing AndAlso moReportParameterCache.ContainsKey(strKey, strSection) Then
            strResult = MakeText(moReportParameterCache.Item(strKey, strSection))
        ElseIf mdGlobals.InteractiveMode Or strDefaultKey = "" Then
            Dim frm As New frmComboBoxBox(DataBlock)

            If Not frm.Ask(_T(strCaption), strLabel, strSearchboxListTag, strDefaultKey, strResult, frmComboBoxBox.enComboBoxData.enIsTag, , frmComboBoxBox.enStyle.enSearchBox) Then
                strResult = Nothing
                SetUserCanceledToReportParametersCache()

            End If

            If moReportParameterCache IsNot Nothing Then moReportParameterCache.Add(strKey, strSection, strResult)
        Else
            strResult = strDefaultKey
        End If

        Return strResult
    End Function


    ''' <summary>
    ''' Exposes the cache so ExecuteScript can pass it to the instance it gives a nested script.
    ''' </summary>
    Public ReadOnly Property ReportParamCache() As mdReport.ReportParameterCache
        Get
            Return moReportParameterCache
        End Get
    End Property


    Public Function GetSharePrice(ByVal strOwner As String, ByVal dStichtag As Date, ByVal strType As String) As Double
        ' GetSharePrice, StoreTransactionSet and GetNextTransaction forward to mdFondsTransactions
        ' with this block. StoreTransactionSet passes Nothing for two arguments this wrapper does
        ' not expose.
        Return mdFondsTransactions.GetSharePrice(Me.DataBlock, strOwner, dStichtag, strType)
    End Function

    Public Sub StoreTransactionSet(ByVal nTransNr As Integer, ByVal nTransType As Integer, ByVal strOwner As String, ByVal nTransCount As Integer, ByVal nTransAmount As Double, Optional ByVal strTransName As String = Nothing, Optional ByVal strTransDescription As String = Nothing)
        mdFondsTransactions.StoreTransactionSet(Me.DataBlock, nTransNr, nTransType, strOwner, nTransCount, nTransAmount, Nothing, Nothing, strTransName, strTransDescription)
    End Sub

    Public Function GetNextTransaction() As Integer
        Return mdFondsTransactions.GetNextTransactionSet(Me.DataBlock)
    End Function

    Public Function GetCurrentTransaction() As Integer
        ' The current transaction lives in mdGlobals, so getting and setting it affects every
        ' clVBA instance, not just this one.
        Return mdGlobals.CurrentTransaction
    End Function

    Public Sub SetCurrentTransaction(ByVal nTrans As Integer)
        mdGlobals.CurrentTransaction = nTrans
    End Sub

    Public Function CalcTerm(Optional ByVal strCalcTerm = Nothing) As clCalcTerms
        ' Returns the global current calc term; GetNextNumber depends on its LastDate.
        Return mdGlobals.CurrentCalcTerm
    End Function

    ''' <summary>Query zu einem Bericht auslesen
    ''' </summary>
    ''' <param name="strReportID">Der Bericht, dessen Query gewünscht wird</param>
    Public Function GetReportQuery(ByVal strReportID As String, Optional bApplyFilter As Boolean = True) As String
        Dim sSQl As New clSQLQuery(DataBlock)
        ' Selects fields 90003 and 90004 of the report whose field 90000 equals strReportID.
        sSQl.AddSimpleWhereClause(mdGlobals.FieldMap("90000"), strReportID)

        sSQl.AddField(mdGlobals.FieldMap("90003"))
        sSQl.AddField(mdGlobals.FieldMap("90004"))

        Dim vData As Object(,) = DataBlock.DataEngine.GetListFromQuery(sSQl)

        ' No row gives Nothing. Otherwise column 0 is decoded with mdDeEncode.Decode as the query
        ' text, and column 1 is passed as filter only when bApplyFilter is set. Only the first row
        ' is used.
        If vData Is Nothing Then
            GetReportQuery = Nothing
        Else
            GetReportQuery = mdReport.BuildReportQuery(DataBlock, mdDeEncode.Decode(MakeText(vData(0, 0))), If(bApplyFilter, MakeText(vData(0, 1)), Nothing), Nothing)
        End If
    End Function


    ''' <summary> SQL-Statement ausführen (bei Löschabfragen).
    ''' ACHTUNG: SQL-Injection Gefahr!
    ''' </summary>
    Public Sub ExecuteSQL(ByVal strSQL As String)
        ' The text runs as written through the execution layer, without field-ID translation or
        ' parameters. Any values embedded in it must already be escaped, for example with
        ' ValueSQL.
        DataBlock.ExecLayer.Execute(strSQL)
    End Sub


    ''' <summary>
    ''' Programm starten, um bsp. Source öffnen zu können, Aufruf in Scriptsprache nur ShellExecute(...)
    ''' </summary>
    ''' <param name="strTarget">Relatives Pfad im Fileversion_xxx</param>
    Public Sub ShellExecute(ByVal strTarget As String)
        ' The relative path is resolved by FixPath before mdTools.ShowFile opens it.
        mdTools.ShowFile(FixPath(strTarget))
    End Sub


    ''' <summary> Datei raussuchen und Exemplar übergeben
    ''' </summary>
    ''' <param name="oID">Der ClRowIdentifier vom Archiv</param>
    Public Sub OpenArchiveDocument(ByVal oID As clRowIdentifier, Optional bAllFiles As Boolean = False)
        ' Chooses the opener by table ID. "7K" uses clEvent_New, where bAllFiles picks OpenFiles
        ' or OpenFile. "7Q" uses clFile and opens one file. A document table with central events
        ' enabled uses clArchive, which also ignores bAllFiles. Any other ID goes to
        ' clArchiveManager, which receives bAllFiles.
        Select Case oID.TableID
            Case "7K"
                Dim AF As New clEvent_New(DataBlock, oID)
                If bAllFiles Then
                    AF.OpenFiles()
                Else
                    AF.OpenFile()
                End If
            Case "7Q"
                Dim AF As New clFile(DataBlock, oID)
                AF.OpenFile()
            Case Else
                If oID.TableID.IsAnyOf(mdGlobals.TableMap.DocumentTables) AndAlso mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                    Dim MA As New clArchive(DataBlock, oID)
                    MA.OpenArchiveDocument()
                Else
                    Dim MA As New clArchiveManager(DataBlock, oID)
                    MA.OpenArchiveDocument(bAllFiles)
                End If
        End Select

    End Sub


    ''' <summary> Versendung einer SMS
    ''' </summary>
    ''' <returns>False bei Fehler</returns>
    Public Function SendSMS(ByVal strNumber As String, ByVal strText As String) As Boolean
        Try
            ' The e-service returns an empty string on success, so a length of 0 means sent.
            ' Protocol faults are matched by message prefix to a specific user message. Other
            ' exceptions are only logged. Every failure ends in False.
            Return mdEService.SendSMS(strNumber, strText, True).Length = 0
        Catch SOAPEx As System.ServiceModel.ProtocolException
            Dim strError As String = SOAPEx.Message

            If strError.StartsWith("com.mimevel.bapi.sms.sender.IllegalSenderBrandException") Then
                mdTools.ShowError(SOAPEx,
                                  _T("Die SMS-Senderkennung ist nicht registriert. Bitte lassen Sie Ihre Absenderkennung durch den Support registrieren."),
                                  True)

            ElseIf strError.StartsWith("com.mimevel.bapi.OutOfCreditsException") Then
                mdTools.ShowError(SOAPEx,
                                  _T("Nicht genügend Credits verfügbar. Bitte lassen Sie Ihre Creditline durch den Support anpassen."),
                                  True)
            ElseIf strError.StartsWith("com.mimevel.soap.NotAuthorizedException") Then
                mdTools.ShowError(SOAPEx,
                                  _T("Keine Berechtigung. Bitte lassen Sie Ihr Kundenkonto durch den Support für den SMS-Versand freischalten."),
                                  True)
            Else
                mdTools.ShowError(SOAPEx, _T("Fehler beim SMS-Versand"), True)
            End If

        Catch e As Exception
            mdLogger.LogException("SendSMS", e)
        End Try
        Return False
    End Function

    Public Function GetUnreadDocuments(ByVal strBeNr) As Integer
        ' The untyped argument is converted to String before the e-service call.
        Return mdEService.GetUnreadDocuments(CType(strBeNr, String))
    End Function

    Public Function PrintReport(ByVal strName As String, ByVal strOutput As String, Optional ByVal bArchive As Boolean = False,
                               Optional ByVal strTableID As String = "",
                               Optional ByVal strRecipient As String = "", Optional ByVal strOwner As String = "",
                               Optional ByVal bWithBelegNr As Boolean = False,
                               Optional strSuffix As String = "", Optional bShowFile As Boolean = True, Optional AdditionalFillValues As Dictionary(Of String, Object) = Nothing) As String
        ' Returns the job's document number, or Nothing when clPrintJob.PrintReport produced no
        ' job.
        Dim PCJ = clPrintJob.PrintReport(DataBlock, strName, strOutput, bArchive, strTableID, strRecipient, strOwner, bWithBelegNr, strSuffix, bShowFile, AdditionalFillValues)
        Return If(PCJ Is Nothing, Nothing, PCJ.Documentnumber)
    End Function


    ''' <summary>Berichtstemplate mit ParamCache Parameter ausfüllen und DokuProperty lesen, abhängig von der Dateiendung das gewünschte Format schreiben.
    ''' </summary>
    ''' <param name="strName">Name des Berichts</param>
    ''' <param name="strFileName">Dateiname mit der zu exportierenden Endung (.pdf,.xls,.csv,.doc,.html)</param>
    ''' <param name="riRecipient">optionaler Empfänger für das Reporting für Proxy</param>
    ''' <returns>Name der Datei</returns>
    Public Function ExportReport(ByVal strName As String, ByVal strFileName As String, Optional ByVal riRecipient As clRowIdentifier = Nothing, Optional dictParameters As Dictionary(Of String, Object) = Nothing) As String
        ' Resolves the report by name first. If that fails and CheckUniqueID(strName, "90") is
        ' False, strName is taken as a report key in the table held in xtbl.RE. Otherwise the call
        ' throws. This is the same negation CheckCarerExist uses for existence.
        Dim ID As clRowIdentifier = mdReport.GetReportIdentifierFromName(DataBlock, strName)
        If ID Is Nothing Then
            If Not DataBlock.GetDataEngine().CheckUniqueID(strName, "90") Then
                ID = New clRowIdentifier(strName, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table)
            Else
                Throw New MimevelException(_TF("Der Bericht '{0}' existiert nicht!", strName))
            End If
        End If
        Dim strExtension As String = IO.Path.GetExtension(strFileName)

        Dim pj As New clPrintJob(DataBlock, ID)
        pj.ExportFileName = strFileName
        pj.ShowFile = False
        If riRecipient IsNot Nothing Then
            pj.Recipient = riRecipient
        End If
        If dictParameters IsNot Nothing Then
            For Each kvParam As KeyValuePair(Of String, Object) In dictParameters
                ' Caller parameters are added to the report's own parameter cache with a Nothing
                ' section before the report is run.
                pj.ReportData.ParameterCache.Add(kvParam.Key, Nothing, kvParam.Value)
            Next
        End If

        ' The lowercased extension picks the output label and export format. ".xls", ".xlsx" and
        ' ".csv" share the Excel label. An extension not listed, such as ".txt", leaves both at
        ' the job's defaults.
        Select Case strExtension.ToLower
            Case ".pdf"
                pj.Output = "Datei: PDF Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.PDF
            Case ".doc"
                pj.Output = "Datei: Word Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.DOC
            Case ".xlsx"
                pj.Output = "Datei: Excel Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.XLSX
            Case ".xls"
                pj.Output = "Datei: Excel Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.XLS
            Case ".csv"
                pj.Output = "Datei: Excel Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.CSV
            Case ".html"
                pj.Output = "Datei: HTML Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.HTML
            Case ".eml"
                pj.Output = "Datei: E-Mail Versand"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.MAIL
            Case ".tiff"
                pj.Output = "Datei: TIFF Export"
                pj.ReportData.EServiceExportFormat = mdReport.enExportFormat.TIFF
        End Select

        ' LoadAndRunReport returns error text. Non-empty text is traced and Nothing is returned
        ' before any output is written.
        Dim strResult As String = pj.LoadAndRunReport(mdGlobals.ConsoleOnly)
        If IsNotEmpty(strResult) Then
            Trace("Fehler beim Drucken" & vbNewLine & strResult)

            Return Nothing
        End If
        pj.PrintReport(mdGlobals.ConsoleOnly)

        ' The returned name is read back from the job after printing rather than from the
        ' argument, so it reflects whatever name the job ended with.
        strFileName = pj.ExportFileName
        pj.DisposeReport()

        Return strFileName
    End Function


    Public Sub PreviewReport(ByVal oJob As clPrintJob)
        ' GetInstance supplies the preview form, which then shows the given job.
        Dim PV As frmPrintPreview = frmPrintPreview.GetInstance(DataBlock)
        PV.ShowReport(oJob)
    End Sub

    ''' <summary>
    ''' letztes archiviertes Versanddatum vom Bericht rausfinden
    ''' </summary>
    ''' <param name="strReportName">Bericht</param>
    ''' <returns>Datum</returns>
    ''' <remarks></remarks>
    Public Function CheckArchive(ByVal strReportName As String, ByVal TableID As String, ByVal strRecipient As String) As Date
        Dim sSQL As New clSQLQuery(DataBlock)
        ' Groups on field 70002 and filters three ways. Field 70005 must match LIKE with the
        ' report name plus "%", so "Rechnung" also matches "Rechnung 2". Field 70620 must equal
        ' the recipient and field 70676 must equal "Bericht".
        sSQL.AddField("70002", , clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
        sSQL.AddSimpleWhereClause("70005", strReportName & "%", , clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Like)
        sSQL.AddSimpleWhereClause("70620", strRecipient, , clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
        sSQL.AddSimpleWhereClause("70676", "Bericht", , clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)

        ' Run without cache so a freshly archived entry is seen.
        Dim oData As Object(,) = DataBlock.DataEngine.GetListFromQuery(sSQL, False)

        ' Returns the first row's value as a date. With no rows it returns Nothing, which as a
        ' Date means the minimum date, not a null.
        If Not oData Is Nothing Then
            Return MakeDate(oData(0, 0))
        Else
            Return Nothing
        End If

    End Function

    Public Function FieldValue(ByVal strFieldID) As Object
        If Me.FetchData IsNot Nothing Then
            ' A delegate set by the caller takes precedence; the field ID is converted to text
            ' before it is passed.
            Return FetchData.Invoke(MakeText(strFieldID))
        Else
            Return DataBlock.GetFieldDataExt(strFieldID)
        End If
    End Function

    Public Function FieldValueSQL(ByVal strFieldID As String) As String
        ' The value comes from FieldValue, so a set FetchData delegate also feeds this path.
        Dim v As Object = Me.FieldValue(strFieldID)

        ' Wrapping the value in field data lets the field's own type decide the SQL literal
        ' format.
        Dim FR As New clRowData.clFieldData(strFieldID, v)
        Return FR.GetSQL()
    End Function

    Public Function ValueSQL(ByVal oValue As Object) As String
        ' Strings become Unicode literals with quotes doubled and surrounding spaces, so O'Neil
        ' gives " N'O''Neil' ". Booleans are tested before the numeric branch and give 1 or 0.
        ' Numbers use the invariant culture, so 1234.5 gives " 1234.5 " even on a German system.
        ' Dates go through SQLTIMESTAMP. Types not handled return Nothing.
        If TypeOf (oValue) Is String Then
            Return " N'" & CType(MakeText(oValue), String).Replace("'", "''") & "' "
        ElseIf TypeOf (oValue) Is Boolean Then
            If MakeBool(oValue) Then
                Return "1"
            Else
                Return "0"
            End If
        ElseIf IsNumeric(oValue) Then
            If oValue Is Nothing Then
                Return " NULL "
            Else
                Return " " & String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}", oValue) & " "
            End If
        ElseIf TypeOf (oValue) Is Date Then
            Return DBLayer.SQLTIMESTAMP(CType(oValue, Date))
        ElseIf TypeOf (oValue) Is Date? Then
            Dim o As Date? = CType(oValue, Date?)
            If o.HasValue Then
                Return DBLayer.SQLTIMESTAMP(o.Value)
            Else
                Return " NULL "
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A nullable without value gives the padded literal " NULL "; otherwise the value goes to the
    ''' date-only overload.
    ''' </summary>
    Public Function DateSQL(ByVal oValue As Date?) As String
        If oValue.HasValue Then
            Return DateSQL(oValue.Value)
        Else
            Return " NULL "
        End If
    End Function

    Public Function DateSQL(ByVal oValue As Date) As String
        ' Renders a date-only value in the database layer's parameter form; DateTimeSQL below
        ' keeps the time part.
        Return DBLayer.SQLDateParameterObject(oValue)
    End Function

    ''' <summary>
    ''' Same pattern as DateSQL: " NULL " for a missing value, otherwise the date-and-time overload.
    ''' </summary>
    Public Function DateTimeSQL(ByVal oValue As Date?) As String
        If oValue.HasValue Then
            Return DateTimeSQL(oValue.Value)
        Else
            Return " NULL "
        End If
    End Function

    Public Function DateTimeSQL(ByVal oValue As Date) As String
        Return DBLayer.SQLDateTimeParameterObject(oValue)
    End Function

    Public Sub SetUniqueID(ByVal vData As String, ByVal strOwner As String, ByVal strTableID As String)
        ' Both SetUniqueID overloads forward to the data block, one taking the parts and one a
        ' ready identifier.
        DataBlock.SetUniqueID(vData, strOwner, strTableID)
    End Sub

    Public Sub SetUniqueID(ByVal oID As clRowIdentifier)
        DataBlock.SetUniqueID(oID)
    End Sub

    Public Sub EmptyCache(ByVal strTable)
        ' Untyped table argument passed straight to the engine's cache reset, so later cached
        ' queries on that table read fresh data.
        DataBlock.DataEngine.EmptyCache(strTable)
    End Sub


    Public Function GetCurrentContract() As clContract
        ' GetCurrentContract, GetCurrentHolding, GetCurrentCustomer and GetCurrentCarer each build
        ' a new object and load the current record into it. The result reflects the selection at
        ' the moment of the call.
        Dim oVertrag As New clContract(DataBlock)
        oVertrag.CurrentContract()
        Return oVertrag
    End Function

    Public Function GetCurrentHolding() As clHolding
        Dim oHolding As New clHolding(Me.DataBlock)
        oHolding.CurrentHolding()
        Return oHolding
    End Function

    Public Function GetCurrentCustomer() As clCustomer
        Dim oKunde As New clCustomer(Me.DataBlock)
        oKunde.CurrentCustomer()
        Return oKunde
    End Function

    Public Function GetCurrentCarer() As clCarer
        Dim oBetreuer As New clCarer(Me.DataBlock)
        oBetreuer.CurrentCarer()
        Return oBetreuer
    End Function

    Public Function FileOpenDialog(Optional ByVal strInitDir As String = "", Optional ByVal strFilter As String = "") As String
        Dim dlg As New clCommonDialog

        Dim strResult As String = ""
        ' Returns "" both when the dialog is cancelled and when it reports failure, so callers
        ' cannot tell the two apart from the result.
        If dlg.VBGetOpenFileName(strResult, InitDir:=strInitDir, strFilter:=strFilter) Then
            Return strResult
        Else
            Return ""
        End If
    End Function

    Public Enum enObject_Type
        enClSCollection = 0
        enClSQLQuery = 1
        enCollection = 2
        enDTAUS = 3
        enClMyCollection = 4
        enCalcTerm = 5
        enProvision = 6
    End Enum

    ''' <summary> Klassenmodul einbinden
    ''' </summary>
    Public Function CreateObject(ByVal lType As enObject_Type) As Object
        ' Maps the enum to a new object bound to this data block where the constructor takes one.
        ' enClMyCollection returns a script wrapper around the collection, not the collection
        ' itself. Unknown values return Nothing.
        Select Case lType
            Case enObject_Type.enClSCollection
                CreateObject = New clSCollection
            Case enObject_Type.enClSQLQuery
                CreateObject = New clSQLQuery(DataBlock)
            Case enObject_Type.enCollection
                CreateObject = New Collection
            Case enObject_Type.enDTAUS
                CreateObject = New clDTAUS(DataBlock)
            Case enObject_Type.enClMyCollection
                CreateObject = New clMyCollectionScriptWrapper(New clMyCollection(Of Object)(DataBlock))
            Case enObject_Type.enCalcTerm
                CreateObject = New clCalcTerms
            Case enObject_Type.enProvision
                CreateObject = New clProvision(DataBlock)

            Case Else ' Other values
                CreateObject = Nothing
        End Select

    End Function

    ''' <summary> Auswahl abholen
    ''' </summary>
    Public Function GetSelectedRecord(Optional ByRef TableID = Nothing, Optional ByRef UniqueID = Nothing, Optional ByRef Owner = Nothing) As clRowIdentifier
        ' Takes the selected item of the main form's active explorer tab. A selection is required,
        ' because a Nothing item makes the property reads below throw. The untyped ByRef
        ' parameters let a script receive table ID, key and owner in variables.
        Dim oID As clRowIdentifier = mdForm.GetRunningMainForm().DataExplorer.ActiveTab.SelectedItem

        TableID = oID.Table.TableID
        UniqueID = oID.Key
        Owner = oID.Owner

        Return oID
    End Function

    ''' <summary> Auswahl setzen
    ''' </summary>
    Public Sub SetSelectedRecord(ByVal TableID As String, ByVal UniqueID As String, ByVal Owner As String)
        ' Resolves the table ID through the table map and defers to the identifier overload.
        Me.SetSelectedRecord(New clRowIdentifier(UniqueID, Owner, mdGlobals.TableMap(TableID)))
    End Sub

    Public Sub SetSelectedRecord(ByVal oTable As mdFieldmap.TableMap.Entry, ByVal UniqueID As String, ByVal Owner As String)
        Me.SetSelectedRecord(New clRowIdentifier(UniqueID, Owner, oTable))
    End Sub

    Public Sub SetSelectedRecord(ByVal oIdentifier As clRowIdentifier)
        ' In MLM mode, identifiers for table 50 are switched to table 10 before the explorer is
        ' chosen. ShowCarer then opens the table-10 explorer with the same key.
        If Settings().DBProps.MLMModus.Value AndAlso oIdentifier.TableID = "50" Then
            oIdentifier.TableID = "10"
        End If

        ' The explorer for the table is fetched, shown first if hidden, and only then asked to
        ' select the item.
        Dim frm As frmDataExplorerForm = frmDataExplorerForm.GetForm(DataBlock, oIdentifier.TableID)
        If Not frm.Visible Then
            frm.ShowWithPos(oIdentifier.TableID, -1, Nothing)
        End If

        frm.DataExplorer.SelectItem(oIdentifier, False)
    End Sub

    Public Sub ReselectRecord()
        ' Reselects the current item in the main form's explorer, passing True.
        mdForm.GetRunningMainForm().DataExplorer.ReselectItem(True)
    End Sub

    Public Function MonthCount(ByVal vDate) As Integer
        ' Converts to a date first, then to the month count; MonthCount2Date below goes the other
        ' way, with lday choosing the day within the month.
        Return mdDate.MonthCount(MakeDate(vDate))
    End Function

    Public Function MonthCount2Date(ByVal lMonthcount As Integer, Optional ByRef lday As Integer = 1) As Date
        Return mdDate.MonthCount2Date(lMonthcount, lday)
    End Function

    Public Function FixedLen(ByVal strText As String, ByVal strFiller As String, ByVal nLength As Short, Optional ByVal nAlignment As clStrUtil.enAlignment = clStrUtil.enAlignment.enAlignRight, Optional ByVal bTrimToLength As Boolean = True) As String
        ' Pads or cuts strText to nLength using strFiller. The alignment decides which side gets
        ' the filler, and bTrimToLength whether longer text is cut.
        Return clStrUtil.FixedLen(strText, strFiller, nLength, nAlignment, bTrimToLength)
    End Function

    Public Function Decode(ByVal vValue As Object) As String
        ' Nothing passes through as Nothing without calling mdDeEncode; Encode below follows the
        ' same rule.
        If vValue Is Nothing Then
            Return Nothing
        Else
            Return mdDeEncode.Decode(vValue)
        End If
    End Function

    Public Function Encode(ByVal vValue As Object) As String
        If vValue Is Nothing Then
            Return Nothing
        Else
            Return mdDeEncode.Encode(vValue)
        End If
    End Function

    ''' <summary> Kaufmännisch runden, liefert Decimal
    ''' </summary>
    ''' <remarks>
    ''' Rounding for screen
    ''' </remarks>
    Public Function RoundKfmDec(ByVal nNumber As Object, ByVal nDecimals As Integer) As Decimal
        ' Converting to Decimal before rounding keeps exact decimal digits. A value like 2.675 is
        ' then rounded from 2.675 itself rather than from its nearest binary Double.
        Return mdTools.RoundKfmDec(MakeDecimal(nNumber, Nothing), nDecimals)
    End Function

    ''' <summary> nKfmsRound, returns Double
    ''' </summary>
    Public Function RoundKfm(ByVal nNumber As Object, ByVal nDecimals As Integer) As Double
        ' Double variant: the value is converted with MakeDouble before mdTools.RoundKfm, so
        ' binary representation applies.
        Return mdTools.RoundKfm(MakeDouble(nNumber, Nothing), nDecimals)
    End Function

    <Obsolete("Bitte Coalesce() benutzen. Macht dasselbe wie IsNullEx()")>
    Public Function IsNullEx(ByVal vValue, ByVal vInstead)
        ' Forwards to Coalesce, as the obsolete attribute says.
        Return mdTools.Coalesce(vValue, vInstead)
    End Function

    ''' <summary> SoundEx von mehreren Werten erstellen lassen (die durch | getrennt in eine Suche mit OR aufgenommen werden können)
    ''' </summary>
    ''' <param name="vValue1"></param>
    ''' <param name="vValue2"></param>
    ''' <param name="vValue3"></param>
    ''' <param name="vValue4"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SoundEXMulti(ByVal vValue1, Optional ByVal vValue2 = Nothing, Optional ByVal vValue3 = Nothing, Optional ByVal vValue4 = Nothing) As String
        ' Each non-Nothing value adds "|" followed by its SoundEX code, and a final "|" closes the
        ' string, so two values give "|c1|c2|". With no values the result is "|". Every code is
        ' enclosed by bars, so a search for "|code|" cannot match part of a neighbouring code.
        Dim strResult As New StringBuilder

        If Not IsNothing(vValue1) Then strResult.Append("|"c).Append(SoundEX(vValue1))
        If Not IsNothing(vValue2) Then strResult.Append("|"c).Append(SoundEX(vValue2))
        If Not IsNothing(vValue3) Then strResult.Append("|"c).Append(SoundEX(vValue3))
        If Not IsNothing(vValue4) Then strResult.Append("|"c).Append(SoundEX(vValue4))
        strResult.Append("|"c)

        Return strResult.ToString
    End Function

    ''' <summary> Soundex-Wert errechnen lassen
    ''' </summary>
    ''' <param name="vValue">Wert der eingesetzt werden muss</param>
    ''' <returns>SoundEX Wert als String</returns>
    ''' <remarks></remarks>
    Public Function SoundEX(ByVal vValue) As String
        ' Trims before encoding, so blank input reaches clStrUtil.SoundEX as Nothing.
        Return clStrUtil.SoundEX(clStrUtil.Trim(vValue))
    End Function

    ''' <summary> Nummer wählen
    ''' </summary>
    Public Sub DialNumber(ByVal vNumber As Object, Optional ByVal vNameOfPerson As Object = Nothing, Optional allowRDPDialling As Boolean = True)
        ' A leading "+" is rewritten to the international prefix "00". Mid is 1-based, so starting
        ' at prefix length plus 1 (position 2) drops just the plus: "+49 30 1" becomes "0049 30
        ' 1".
        Dim strNumber As String = MakeText(vNumber).Trim
        Dim strPrefix As String = "+"

        If strNumber.StartsWith(strPrefix) Then
            strNumber = "00" & mdToolsPrivate.Mid(strNumber, strPrefix.Length + 1)
        End If

        ' The third argument is passed as True on every call.
        mdTelephony.DialNumber(strNumber, MakeText(vNameOfPerson), True)
    End Sub

    Public Function GetPhoneLines() As String(,)
        Dim lineList = mdTelephony.GetLines()

        ' Two columns per line: column 0 holds the name and column 1 the permanent line ID as
        ' text. With no lines the bounds are (-1, 1), which gives an array with zero rows rather
        ' than an error.
        Dim lineInfoArray As String(,) = New String(lineList.Count - 1, 1) {}

        For lineCount As Integer = 0 To lineList.Count - 1
            lineInfoArray(lineCount, 0) = lineList(lineCount).Name
            lineInfoArray(lineCount, 1) = lineList(lineCount).PermanentLineID.ToString()
        Next

        Return lineInfoArray
    End Function

    Public Function GetDialLine() As String
        Return mdTelephony.GetDialLine().ToString()
    End Function

    Public Sub SetDialLine(strLine As String)
        ' The text is converted with MakeInt and then CUInt, so a negative number raises an
        ' OverflowException.
        mdTelephony.SetDialLine(CUInt(MakeInt(strLine)))
    End Sub


    ''' <summary>
    ''' Gibt denn der Ort zurück, wenn es nur einen zu der PLZ gibbt
    ''' </summary>
    ''' <param name="strcountry">Das Land</param>
    ''' <param name="strCity">Der Ort aus Adressmaske</param>
    ''' <param name="strZip">Die PLZ aus der Adressmaske</param>
    Public Function GetCityByZip(ByVal strCountry As String, ByVal strCity As String, ByVal strZip As String) As String
        ' Works only when the city is still empty and a zip is given; otherwise it returns
        ' Nothing. With an empty city the zip must not be Nothing, because its Length is read.
        If mdTools.IsNotEmpty(strCity) OrElse strZip.Length = 0 Then
            Return Nothing
        End If

        ' Parameterized, cached lookup of the distinct city names for the zip and country.
        Dim arrList As Object(,) = Me.GetListFromQuery("
SELECT DISTINCT OR_Ort 
FROM Common_OR_Orte 
WHERE OR_PLZ = @Zip 
	AND OR_Staat = @Country", True, True,
            DBLayer.NewParameter("Zip", strZip),
            DBLayer.NewParameter("Country", strCountry))
        ' No match returns the city unchanged, which is empty at this point. Exactly one row
        ' (upper bound 0) fills the city directly. Several rows ask the user.
        If arrList Is Nothing Then
            'Keine Vorschläge
            Return strCity
        ElseIf 0 = UBound(arrList, 1) Then
            strCity = MakeText(arrList(0, 0))
        ElseIf UBound(arrList, 1) > 0 Then
            ' The empty default forces a dialog whenever no cached answer exists. The key is
            ' "ParamComboBox:ort:ort:" and the section is the whole tag including zip and country,
            ' so each zip and country pair is cached separately.
            Dim DummyID As String = Trim(ParamComboBox("Ort", "Ort:", "list,07805|listfilter,07812," & strZip & "&07800," & strCountry, ""))
            ' The combo returns an ID; the city name is read back with a second query, with quotes
            ' in the ID doubled.
            strCity = GetDataBlock().DataEngine.GetStrFromQuery("SELECT OR_Ort FROM Common_OR_Orte WHERE OR_ID = '" & MakeText(DummyID).Replace("'", "''") & "'", False)
        End If

        Return strCity
    End Function


    Public Function RightsManagement() As clRightsManagement
        Return mdGlobals.RightsManager
    End Function


    Public Function GetNextNumber(ByVal nType As Integer) As String
        ' Uses the last date of the global calc term as the reference date for the receipt
        ' counter.
        Return clReceiptCounter.GetNextNumber(DataBlock, nType, CalcTerm().LastDate, True)
    End Function

    Public Function GetActivationCode(Optional ByVal ttlInDays As Integer = 30) As String
        Dim preFix As String = "ActivationV1"
        Dim strTTL As String
        Dim activationTTL As DateTime = Date.Today.AddDays(ttlInDays)
        ' The expiry is today plus ttlInDays, written in year-month-day order, so 30 gives the
        ' date 30 days ahead.
        strTTL = activationTTL.ToString("yyyy-MM-dd")

        Dim aCode As String = mdEService.GenerateActivationCode()

        ' Result format is "ActivationV1$<expiry>$<code>". CreateWebLogin stores this as the
        ' initial value of field 45805, the field GetWebLogin later reads as password.
        Return preFix & "$" & strTTL & "$" & aCode
    End Function

    Public Function GetRandomPassword() As String
        Return mdEService.GenerateRandomPassword(0, 4, 3, 0, Nothing)
    End Function


    Public Function NumberToWords(ByVal lVal As Object, Optional ByVal strLanguage As String = "DE") As String
        Dim strResult As String

        ' The language code is matched case-insensitively. The number is converted to Integer
        ' before spelling. An unknown code returns the German text "Sprache unbekannt" instead of
        ' throwing.
        Select Case strLanguage.ToUpper
            Case "DE"
                strResult = mdInput.NumberToWordsDE(MakeInt(lVal))
            Case "EN"
                strResult = mdInput.NumberToWordsEN(MakeInt(lVal))
            Case "FR"
                strResult = mdInput.NumberToWordsFR(MakeInt(lVal))
            Case Else
                strResult = "Sprache unbekannt"
        End Select

        NumberToWords = strResult
    End Function

    '-------------------------------------------------------------------------------
    '  kopiert die Datei strFileName in ein archiv
    '
    '  Eingabe
    '     strFileName    - Komplettpfad zur Datei, die kopiert werden soll
    '
    '-------------------------------------------------------------------------------
    Public Function CreateArchive(ByVal strTableID As String, ByVal strUniqueID As String, ByVal strOwner As String, ByVal strFileName As String, ByVal strEvent As String, ByVal strSubject As String, ByVal strDescription As String, Optional dDate As Object = Nothing) As String

        Try
            ' The manager is bound to the table. The archive call receives the owning record as an
            ' identifier, and only the key of the resulting identifier is returned.
            Dim sa As New clArchiveManager(DataBlock, strTableID)
            Return sa.Archive(strFileName, strEvent, strSubject, strDescription, New clRowIdentifier(strUniqueID, strOwner, strTableID), dDate, Nothing, Nothing).Key
        Catch e As Exception
            ' Errors are shown to the user and swallowed, so a failed archive returns Nothing.
            mdTools.ShowError(e)
        End Try

        Return Nothing
    End Function

    Public Function CreateArchiveIdent(ByVal strTableID As String, ByVal strUniqueID As String, ByVal strOwner As String, ByVal strFileName As String, ByVal strEvent As String, ByVal strSubject As String, ByVal strDescription As String, Optional dDate As Object = Nothing, Optional ByVal strDMSType As String = Nothing) As clRowIdentifier

        Try
            ' Like CreateArchive, but passes the DMS type and returns the full identifier instead
            ' of its key.
            Dim sa As New clArchiveManager(DataBlock, strTableID)
            Return sa.Archive(strFileName, strEvent, strSubject, strDescription, New clRowIdentifier(strUniqueID, strOwner, strTableID), dDate, Nothing, strDMSType)
        Catch e As Exception
            mdTools.ShowError(e)
        End Try

        Return Nothing

    End Function

    ''' <summary> Die übergebende Datei archivieren - Neu mit Übersetzung ihres Fileversion Pfades
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="oTargetRecord"></param>
    ''' <param name="strEventType"></param>
    ''' <param name="strSubject"></param>
    ''' <param name="strDescription"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Function ArchiveFile(ByVal strFileName As String, ByVal oTargetRecord As clRowIdentifier, ByVal strEventType As String, ByVal strSubject As String, Optional ByVal strDescription As String = "", Optional dDate As Object = Nothing) As clRowIdentifier
        Dim CurrentArchiveMan As New clArchiveManager(GetDataBlock, oTargetRecord)
        ' First pass with an empty file name creates the archive entry, so its ID and primary-file
        ' key exist before the target path is computed.
        CurrentArchiveMan.Archive("", strEventType, strSubject, strDescription, oTargetRecord, CType(dDate, Date), Nothing, Nothing)

        ' The path is derived from the primary file's key under central events, otherwise from the
        ' manager's ID. This step therefore has to come after the first Archive call.
        Dim strTargetPath As String = GetResultingArchivePathForID(strFileName, If(Settings().DBProps.UseCentralEvents.Value, CurrentArchiveMan.PrimaryFile.Key, CurrentArchiveMan.ID))

        ' The storage copy returns the name actually used. That name, not the original, is stored
        ' on the primary file before the second Archive call saves it.
        strFileName = clArchiveStorage.Copy(strFileName, FixPath(strTargetPath))

        CurrentArchiveMan.PrimaryFile.File = strFileName
        CurrentArchiveMan.Archive()

        Return CurrentArchiveMan.Identifier
    End Function


    ''' <summary>
    ''' Set Mouse-Cursor to hourglast
    ''' </summary>
    Public Sub SetHourglass()
        mdHourglass.SetHourglass()
    End Sub

    Public Sub RemoveHourglass()
        ' Counterpart of SetHourglass: removes the wait cursor through mdHourglass.
        mdHourglass._RemoveHourglass()
    End Sub

    Public Sub ShowGoogleMaps(ByVal strStreet, ByVal strZIP, ByVal strCity)
        ' The untyped address parts are converted to text before the map lookup is shown.
        mdEService.ShowGoogleMaps(MakeText(strStreet), MakeText(strZIP), MakeText(strCity))
    End Sub

    Public Sub ShowSimpleReport(ByVal strSQL As Object, Optional ByVal strTitle As String = Nothing)
        Dim ar As New clAutoReport(DataBlock)

        ' The SQL goes to the engine's GetDataTableFromQuery directly, without the
        ' ReplaceFieldAndTableIDs step used by this class's own GetDataTableFromQuery.
        Dim DT As DataTable = DataBlock.DataEngine.GetDataTableFromQuery(MakeText(strSQL))
        If DT.IsInitialized Then
            ' The report layout is generated from the table's columns, run against the same table,
            ' and shown in the shared preview form.
            Dim As_Report As clActiveReport = ar.ReportFromRecordset(DT, strTitle)
            As_Report.RunWithDataSource(DT)

            Dim PV As frmPrintPreview = frmPrintPreview.GetInstance(DataBlock)
            PV.ShowActiveReport(As_Report)
        End If
    End Sub

    Public Function User() As clUser
        ' User, Settings, SessionInfo and Commandline return the global objects from mdGlobals, so
        ' they are the same for every instance.
        Return mdGlobals.User
    End Function

    Public Function Settings() As clSettings
        Return mdGlobals.Settings
    End Function

    Public Function SessionInfo() As clSessionInfo
        Return mdGlobals.SessionInfo
    End Function


    Public Function Commandline() As clCommandLineArgs
        Return mdGlobals.CommandLine
    End Function


    ''' <summary> Filename zu kopieren feststellen
    ''' </summary>
    ''' <param name="strFileName">Filename</param>
    ''' <param name="strID">Aktueller Record</param>
    ''' <returns>Pfad</returns>
    ''' <remarks></remarks>
    Public Function GetResultingArchivePathForID(ByVal strFileName As Object, ByVal strID As String) As String
        ' Chooses table "7Q" when central events are enabled and "70" otherwise, then defers to
        ' the shared version.
        Return GetResultingArchivePathForID(DataBlock, strFileName, If(mdGlobals.Settings.DBProps.UseCentralEvents.Value, "7Q", "70"), strID)
    End Function


    Public Function GetResultingArchivePathForID(ByVal strFileName As Object, ByVal strTableId As String, ByVal strID As String) As String
        Return GetResultingArchivePathForID(DataBlock, strFileName, strTableId, strID)
    End Function


    Public Shared Function GetResultingArchivePathForID(ByVal Datablock As clDataBlock, ByVal strFileName As Object, ByVal strTableId As String, ByVal strID As String) As String
        Dim FN As New clFileName
        ' Splits the given name so only its file-name and extension parts feed the naming rules.
        FN.SplitUp(MakeText(strFileName))

        Try
            ' First tries the file record with this ID in the table held in xtbl.FI, and uses its
            ' naming. Any exception is logged and the archive-manager naming below is used
            ' instead.
            Dim oFile As New clFile(Datablock, New clRowIdentifier(strID, xtbl.FI.Table))
            Return oFile.GetFileName(FN.FileName, FN.Extension)
        Catch ex As Exception
            mdLogger.LogException("GetResultingArchivePathForID failed", ex)
        End Try

        ' Fallback: the manager for strTableId is given the ID, and its file name is turned into
        ' an archive path; strTableId matters only on this path.
        Return mdTools.MakeArchivePath(New clArchiveManager(Datablock, strTableId) With {
            .ID = strID
            }.GetFileName(FN.FileName, FN.Extension))
    End Function


    Public Function GetResultingArchivePathForIdentifier(ByVal strFileName As Object, ByVal oIdentifier As clRowIdentifier) As String
        Return GetResultingArchivePathForIdentifier(DataBlock, strFileName, oIdentifier)
    End Function

    Public Shared Function GetResultingArchivePathForIdentifier(ByVal Datablock As clDataBlock, ByVal strFileName As Object, ByVal oIdentifier As clRowIdentifier) As String
        Dim FN As New clFileName
        FN.SplitUp(MakeText(strFileName))

        Try
            ' Only "7Q" identifiers try clFile naming; any other identifier, or a failure, goes to
            ' the archive manager built from the identifier.
            If oIdentifier.TableID = "7Q" Then
                Dim oFile As New clFile(Datablock, oIdentifier)
                Return oFile.GetFileName(FN.FileName, FN.Extension)
            End If
        Catch ex As Exception
            mdLogger.LogException("GetResultingArchivePathForID failed", ex)
        End Try

        Dim ArchiveManager As New clArchiveManager(Datablock, oIdentifier)

        Return mdTools.MakeArchivePath(ArchiveManager.GetFileName(FN.FileName, FN.Extension))

    End Function

    ''' <summary>Datei in die Archivdateien kopieren
    ''' </summary>
    ''' <param name="strFileName">Der Dateiname</param>
    ''' <param name="strPrefix">Prefix vor den Dateinamen, wird zum Dateinamen und in den Dateipfad integriert (optional)</param>
    ''' <returns>Dateiname, so wie er sich gegenüber der Payload-URL zeigt</returns>
    ''' <remarks>Anstelle dieses Aufrufs ist CopyFileToArchive(clDatablock, strFilename, riFile) zu bevorzugen</remarks>
    <Obsolete("Use function with clRowIdentifier")>
    Public Function CopyFileToArchive(ByVal strFileName As Object, Optional ByVal strPrefix As String = "", Optional ByVal bReplaceAndBackupPrevious As Boolean = False) As String
        ' Both CopyFileToArchive overloads forward to clArchive with this data block; the
        ' identifier form replaces the prefix argument.
        Return clArchive.CopyFileToArchive(DataBlock, strFileName, strPrefix, bReplaceAndBackupPrevious)
    End Function

    Public Function CopyFileToArchive(ByVal strFileName As Object, ByVal riFile As clRowIdentifier, Optional ByVal bReplaceAndBackupPrevious As Boolean = False) As String
        Return clArchive.CopyFileToArchive(DataBlock, strFileName, riFile, bReplaceAndBackupPrevious)
    End Function


    ''' <summary>Getting the path for a file in cms/dms
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="oTargetObject"></param>
    Public Function GetCMSPathForFile(strFileName As String, riFile As clRowIdentifier, oTargetObject As clRowIdentifier) As String
        ' Both GetCMSPathForFile overloads forward to clCms; the obsolete one takes the file ID as
        ' a string.
        Return clCms.GetCMSPathForFile(strFileName, riFile, oTargetObject)
    End Function

    <Obsolete("Use function with clRowIdentifier")>
    Public Function GetCMSPathForFile(strFileName As String, strFileID As String, oTargetObject As clRowIdentifier) As String
        Return clCms.GetCMSPathForFile(strFileName, strFileID, oTargetObject)
    End Function

    <Obsolete("Use function GetCMSPathForFile")>
    Public Function CopyFileToDMSPath(ByVal strFileName As String, ByVal strFileID As String, ByVal oTargetObject As clRowIdentifier, Optional ByVal bReplaceAndBackupPrevious As Boolean = False) As String
        ' Forwards to the string-ID variant of CopyFileToCMSPath.
        Return CopyFileToCMSPath(strFileName, strFileID, oTargetObject, bReplaceAndBackupPrevious)
    End Function

    <Obsolete("Use function with clRowIdentifier")>
    Public Function CopyFileToCMSPath(ByVal strFileName As String, ByVal strFileID As String, ByVal oTargetObject As clRowIdentifier, Optional ByVal bReplaceAndBackupPrevious As Boolean = False) As String
        Dim FN As New clFileName(strFileName)
        ' A source file that does not exist returns Nothing without copying. Otherwise the CMS
        ' destination is computed, the file copied, and the copied path converted with
        ' MakeCMSPath.
        If FN.Exists Then
            Dim DestName As New clFileName(clCms.GetCMSPathForFile(strFileName, strFileID, oTargetObject))

            Return mdTools.MakeCMSPath(CopyFileToPath_Int(FN, DestName, bReplaceAndBackupPrevious))
        Else
            Return Nothing
        End If
    End Function

    Public Function CopyFileToCMSPath(ByVal strFileName As String, ByVal riFile As clRowIdentifier, ByVal oTargetObject As clRowIdentifier, Optional ByVal bReplaceAndBackupPrevious As Boolean = False) As String
        Dim FN As New clFileName(strFileName)
        ' Identifier variant with the same flow: existence check, CMS destination, copy, then
        ' MakeCMSPath on the result.
        If FN.Exists Then
            Dim DestName As New clFileName(clCms.GetCMSPathForFile(strFileName, riFile, oTargetObject))

            Return mdTools.MakeCMSPath(CopyFileToPath_Int(FN, DestName, bReplaceAndBackupPrevious))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary> zu FileCopy
    ''' </summary>
    Private Function CopyFileToPath_Int(ByVal oFN As clFileName, ByVal oDest As clFileName, ByVal bReplaceAndBackupPrevious As Boolean) As String
        ' Shared copy helper for both CMS variants; bReplaceAndBackupPrevious is passed through to
        ' clArchive.
        Return clArchive.CopyFileToPath_Int(DataBlock, oFN, oDest, bReplaceAndBackupPrevious)
    End Function

    ''' <summary> Trapezfunktion
    ''' </summary>
    ''' <param name="val"></param>
    ''' <param name="nLowerBound"></param>
    ''' <param name="nUpperBound"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsBetween(Of T As IComparable)(ByVal val As T, nLowerBound As T, nUpperBound As T) As Boolean
        Try
            ' Inclusivity of the bounds is decided by mdTools.Between. Any exception, for example
            ' from comparing with Nothing, yields False instead of propagating.
            Return mdTools.Between(val, nLowerBound, nUpperBound)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Vergleich ob strValue gleich einem der Parameter ist, als bessere Alternative zum IN Sql Operator
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <param name="o0"></param>
    ''' <param name="o1"></param>
    ''' <param name="o2"></param>
    ''' <param name="o3"></param>
    ''' <param name="o4"></param>
    ''' <param name="o5"></param>
    ''' <param name="o6"></param>
    ''' <param name="o7"></param>
    ''' <param name="o8"></param>
    ''' <param name="o9"></param>
    ''' <returns></returns>
    Public Function IsOneOf(ByVal strValue As String,
                                     Optional ByVal o0 As String = cstrDummy,
                                     Optional ByVal o1 As String = cstrDummy,
                                     Optional ByVal o2 As String = cstrDummy,
                                     Optional ByVal o3 As String = cstrDummy,
                                     Optional ByVal o4 As String = cstrDummy,
                                     Optional ByVal o5 As String = cstrDummy,
                                     Optional ByVal o6 As String = cstrDummy,
                                     Optional ByVal o7 As String = cstrDummy,
                                     Optional ByVal o8 As String = cstrDummy,
                                     Optional ByVal o9 As String = cstrDummy) As Boolean
        ' Omitted slots hold the sentinel text, not Nothing, so a Nothing value matches only when
        ' Nothing was passed explicitly as a candidate.
        If strValue Is Nothing Then
            Return o0 Is Nothing OrElse o1 Is Nothing OrElse o2 Is Nothing _
               OrElse o3 Is Nothing OrElse o4 Is Nothing OrElse o5 Is Nothing _
               OrElse o6 Is Nothing OrElse o7 Is Nothing OrElse o8 Is Nothing OrElse o9 Is Nothing
        End If
        ' String.Equals compares ordinally and case-sensitively, so IsOneOf("abc", "ABC") is
        ' False.
        Return strValue.Equals(o0) OrElse strValue.Equals(o1) OrElse strValue.Equals(o2) _
               OrElse strValue.Equals(o3) OrElse strValue.Equals(o4) OrElse strValue.Equals(o5) _
               OrElse strValue.Equals(o6) OrElse strValue.Equals(o7) OrElse strValue.Equals(o8) OrElse strValue.Equals(o9)
    End Function
    ''' <summary>
    ''' Vergleich ob nValue gleich einem der Parameter ist, als bessere Alternative zum IN Sql Operator
    ''' </summary>
    ''' <param name="nValue"></param>
    ''' <param name="n0"></param>
    ''' <param name="n1"></param>
    ''' <param name="n2"></param>
    ''' <param name="n3"></param>
    ''' <param name="n4"></param>
    ''' <param name="n5"></param>
    ''' <param name="n6"></param>
    ''' <param name="n7"></param>
    ''' <param name="n8"></param>
    ''' <param name="n9"></param>
    ''' <returns></returns>
    Public Function IsOneOf(ByVal nValue As Integer,
                                     Optional ByVal n0 As Integer = cnDummy,
                                     Optional ByVal n1 As Integer = cnDummy,
                                     Optional ByVal n2 As Integer = cnDummy,
                                     Optional ByVal n3 As Integer = cnDummy,
                                     Optional ByVal n4 As Integer = cnDummy,
                                     Optional ByVal n5 As Integer = cnDummy,
                                     Optional ByVal n6 As Integer = cnDummy,
                                     Optional ByVal n7 As Integer = cnDummy,
                                     Optional ByVal n8 As Integer = cnDummy,
                                     Optional ByVal n9 As Integer = cnDummy) As Boolean
        ' Integer counterpart with up to ten candidates; omitted slots hold cnDummy.
        Return nValue = n0 OrElse nValue = n1 OrElse nValue = n2 OrElse nValue = n3 OrElse nValue = n4 OrElse nValue = n5 OrElse nValue = n6 OrElse nValue = n7 OrElse nValue = n8 OrElse nValue = n9
    End Function

    Public Function StartsWithOneOf(ByVal strValue As String, ParamArray arrOneOf() As String) As Boolean
        ' Nothing or empty input gives False before any candidate is looked at.
        If String.IsNullOrEmpty(strValue) Then Return False
        For Each o In arrOneOf
            ' Empty candidates are skipped, because every string starts with "".
            ' StartsWithOneOf("DE12", "AT", "DE") is True.
            If IsNotEmpty(o) AndAlso strValue.StartsWith(o) Then Return True
        Next
        Return False
    End Function


    Public Function EndsWithOneOf(ByVal strValue As String, ParamArray arrOneOf() As String) As Boolean
        ' Same rules as StartsWithOneOf, applied to the end of the string.
        If String.IsNullOrEmpty(strValue) Then Return False
        For Each o In arrOneOf
            If IsNotEmpty(o) AndAlso strValue.EndsWith(o) Then Return True
        Next
        Return False
    End Function

    Public Function IsNotEmpty(ByVal strIn As String) As Boolean
        Return mdTools.IsNotEmpty(strIn)
    End Function

    Public Function IsNull(o As Object) As Boolean
        ' Checks for Nothing only, so a DBNull value reports False.
        Return (o Is Nothing)
    End Function

    Public Function GetVAT(dDate As Date, Optional bReduced As Boolean = False) As Decimal
        ' The VAT rate depends on the date and on whether the reduced rate is asked for.
        Return mdTypes.GetVAT(dDate, bReduced)
    End Function


    Public Function CheckAccountInfo(vBLZ As String, vKontoNr As String) As Integer
        ' Uses the German checker in both steps. The result is 1 for an invalid bank code and 2
        ' for an account number that fails the check for that code, so 2 implies the code itself
        ' passed. The result is 0 when both pass.
        If Not garveLin.Net.BankTools.mdBankToolGlobal.AccountChecker("DE").CheckBLZ(vBLZ) Then
            Return 1
        ElseIf Not garveLin.Net.BankTools.mdBankToolGlobal.AccountChecker("DE").CheckAccountNo(vBLZ, vKontoNr) Then
            Return 2
        End If
        Return 0
    End Function

    Public Function CheckAccountInfoSEPAMimevelErrors(strCountry As String, strBankCode As String, strAccountNo As String, strIBAN As String, strBIC As String) As MimevelError()
        ' Inputs are trimmed first so blanks reach the check as Nothing; the errors come back as
        ' objects.
        Return garveLin.Net.BankTools.clBankAccount.CheckBankAccountMimevelErrors(Me.Trim(strCountry), Me.Trim(strBankCode), Me.Trim(strAccountNo), Me.Trim(strIBAN), Me.Trim(strBIC))
    End Function

    Public Function CheckIbanBicMimevelError(strIBAN As String, strBIC As String) As MimevelError
        ' Checks an IBAN together with its BIC after the same trimming.
        Return garveLin.Net.BankTools.clBankAccount.CheckIbanBicMimevelError(Me.Trim(strIBAN), Me.Trim(strBIC))
    End Function

    <Obsolete("Use CheckAccountInfoSEPAMimevelErrors() instead")>
    Public Function CheckAccountInfoSEPA(strCountry As String, strBankCode As String, strAccountNo As String, strIBAN As String, strBIC As String) As String()
        ' Obsolete variant: runs the same check and returns only the message text of each error.
        Dim arrErrors As MimevelError() = garveLin.Net.BankTools.clBankAccount.CheckBankAccountMimevelErrors(Me.Trim(strCountry), Me.Trim(strBankCode), Me.Trim(strAccountNo), Me.Trim(strIBAN), Me.Trim(strBIC))
        Return arrErrors.Select(Function(oError As MimevelError) oError.getMessage()).ToArray
    End Function

    <Obsolete("Typing Error: Use CheckAccountInfoSEPA() instead")>
    Public Function CheckAccontInfoSEPA(strCountry As String, strBankCode As String, strAccountNo As String, strIBAN As String, strBIC As String) As String()
        ' Alias for a misspelled name that forwards to CheckAccountInfoSEPA.
        Return Me.CheckAccountInfoSEPA(strCountry, strBankCode, strAccountNo, strIBAN, strBIC)
    End Function

    Public Function CheckIBAN(ByVal strIBAN As String) As Boolean
        ' Validates an IBAN on its own, without a country argument.
        Return garveLin.Net.BankTools.clBanks.CheckIBAN(strIBAN)
    End Function


    Public Function GenerateIBAN(strCountryCode As String, strBLZ As String, strKontoNr As String) As String
        ' The library method takes account number before bank code, the reverse of this wrapper's
        ' parameter order.
        Return garveLin.Net.BankTools.mdBankToolGlobal.AccountChecker(strCountryCode).CalculateIBAN(strKontoNr, strBLZ, strCountryCode)
    End Function


    Public Function GetBICForIBAN(strCountryCode As String, strIBAN As String) As String
        ' Derives the BIC from an IBAN using the checker for the given country.
        Return garveLin.Net.BankTools.mdBankToolGlobal.AccountChecker(strCountryCode).GetBIC(strIBAN, strCountryCode)
    End Function

    Public Function GetBICForBankCode(ByVal strCountryCode As String, ByVal strBLZ As String) As String
        ' Countries known to the bank library use its lookup. Other countries fall back to field
        ' 01804 of the first record whose field 01000 equals the bank code and whose field 01805
        ' equals the country.
        If garveLin.Net.BankTools.clBanks.KnownCountry(strCountryCode) Then
            Return garveLin.Net.BankTools.mdBankToolGlobal.AccountChecker(strCountryCode).GetBIC(strBLZ)
        Else
            Return MakeText(DOM("01804", enDOMFunction.DOMFirst, "01000," & strBLZ & "&01805," & strCountryCode))
        End If
    End Function

    ''' <summary> Datei Lastschrift für Betreuer Zahlungen erstellen
    ''' </summary>
    Public Function CreateCarerLastschrift_Temp(ByVal strBLZ As String, ByVal strKto As String, ByVal strKtoInhaber As String, ByVal strMessageID As String, ByVal dValue() As Double, ByVal strText() As String, ByVal Carer() As String) As String
        ' The temporary file gets the extension "dta"; its path is returned on success.
        Dim strFileName As String = GetTemporaryFileName("dta")

        Dim colPayment As New List(Of garveLin.Net.BankTools.clPaymentTransaction)

        'Bankinfo des Zahlers für den der Vorgang ist - immer dazu notwendig
        Dim oAddrPayer As New garveLin.Net.BankTools.mdBankToolGlobal.clAddress
        ' The payer's address and bank are fixed to country DE; only the account holder's name is
        ' taken from the caller.
        oAddrPayer.CountryCode = "DE"
        oAddrPayer.Name1 = strKtoInhaber

        Dim oAddrPayerBank As New garveLin.Net.BankTools.mdBankToolGlobal.clAddress
        oAddrPayerBank.CountryCode = "DE"

        Dim oAccOfPayer As New garveLin.Net.BankTools.clBankAccount(oAddrPayer, oAddrPayerBank, strBLZ, strKto)

        ' Batch booking follows the database setting.
        Dim bInitial = Settings.DBProps.SEPABatchBooking.Value

        ' dValue, strText and Carer are parallel arrays indexed together. The loop is bounded by
        ' dValue, so the other two need at least as many entries.
        For nCarer As Integer = 0 To dValue.GetUpperBound(0)
            Dim ocarer As New clCarer(DataBlock, Carer(nCarer))

            ' Each payment uses the carer's bank account, today's date and EUR. The text is split
            ' on "|" into separate remittance lines.
            Dim payment As New garveLin.Net.BankTools.clPaymentTransaction(
                ocarer.BankAccount.CreateBankAccount(),
                Date.Today,
                CDec(dValue(nCarer)),
                "EUR",
                strText(nCarer).Split("|"c),
                Nothing)

            colPayment.Add(payment)
        Next

        Dim OP As New garveLin.Net.BankTools.clPaymentFile(False, garveLin.Net.BankTools.mdBankToolGlobal.enZahlungsverkehrsart.SEPA_LASTSCHRIFT, oAccOfPayer, colPayment, Date.Today, strMessageID, bInitial)


        'Write File

        OP.SepaFormat = Me.Settings.DBProps.SEPAPaymentFormatVersion
        Dim sepaWriter As New garveLin.Net.BankTools.clPaymentSEPA(OP)
        Dim strContent As String = sepaWriter.CreateContent()

        ' Nothing is written and Nothing is returned when the SEPA writer reports errors.
        If Not sepaWriter.Errors.IsError() Then
            ' "CRLF" keeps the generated endings. "CR" replaces Environment.NewLine with CR. Any
            ' other setting turns CRLF into LF, so "a\r\nb" becomes "a\nb".
            Select Case Settings.DBProps.CSVLineEndings
                Case "CRLF"
                Case "CR"
                    strContent = strContent.Replace(Environment.NewLine, vbCr)
                Case Else
                    strContent = strContent.Replace(ControlChars.CrLf, vbLf)
            End Select

            ' Written as Windows-1252 bytes, so characters outside that code page cannot be
            ' represented in the file.
            WriteBinaryFile(strFileName, Encoding.GetEncoding("Windows-1252").GetBytes(strContent))
            Return strFileName
        End If


        Return Nothing
    End Function


    <Obsolete>
    Public Function GetDefaultKey(ByVal strTableID As String, Optional ByVal strCategory As String = "") As String
        ' Obsolete pass-through to frmNewRecord.GetDefaultKey for the given table and category.
        Return frmNewRecord.GetDefaultKey(Me.DataBlock, strTableID, strCategory)
    End Function


    Public Function CalcZinsValueFromContract(ByVal strVertragsNr As String, ByVal strProduct As String, ByVal vData As Object, ByVal dStartDate As Double, ByVal strFIDStart As String, ByVal dEndDate As Double, ByVal strFIDStop As String, ByVal strCalcMethod As String, ByVal dHabenZins As Double, ByVal dSollZins As Double) As Double
        mdTools.YetToImplement()

        Return Double.NaN

    End Function


    Public Function GetCarer(ByVal strBeNr As String) As clCarer
        ' GetCarer and GetCustomer construct new objects from the key on each call.
        Return New clCarer(Me.DataBlock, strBeNr)
    End Function

    Public Function CheckCarerExist(ByVal strBeNr As String) As Boolean
        ' Existence is the negation of CheckUniqueID for table 50, the same test ExportReport uses
        ' to accept a raw key; CheckCustomerExist applies it to table 10.
        Return Not Me.DataBlock.DataEngine.CheckUniqueID(strBeNr, "50")
    End Function

    Public Sub ShowCarer(ByVal strBeNr As String)
        ' Uses the engine's current owner for table 50, and SetSelectedRecord may redirect table
        ' 50 to table 10 in MLM mode.
        Me.SetSelectedRecord("50", strBeNr, DataBlock.DataEngine.GetCurrentOwner("50"))
    End Sub

    Public Function GetCustomer(ByVal strMgNr As String) As clCustomer
        Return New clCustomer(Me.DataBlock, strMgNr)
    End Function

    Public Sub ShowCustomer(ByVal strMgNr As String)
        ' Same as ShowCarer for table 10 with that table's current owner.
        SetSelectedRecord("10", strMgNr, DataBlock.DataEngine.GetCurrentOwner("10"))
    End Sub

    Public Function CheckCustomerExist(ByVal strMgNr As String) As Boolean
        Return Not Me.DataBlock.DataEngine.CheckUniqueID(strMgNr, "10")
    End Function

    ''' <summary>
    ''' Erstellen eines neuen Prozesses mittels Prozess-Framework
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateProcess() As clProcess
        ' Process creation is delegated to the main form instance.
        Return frmMain.GetInstance.CreateNewProcess()
    End Function

    ''' <summary> Einen Prozess starten.
    ''' </summary>
    ''' <param name="strProcessIDOrProcessname">Clienttabellen-Schlüssel (00) des auszulösenden Prozesses, alternativ kann auch die eindeutige Bezeichnung (Prozessname) eines Prozesses angegeben werden.</param>
    ''' <param name="oTargetID">Eindeutiger Schlüssel des zu verarbeitenden Datensatzes</param>
    ''' <param name="strProcessAttribute">Zusatzinformation zum Prozess</param>
    ''' <returns>Der generierte Prozess oder Nothing bei Zeitproblem bzw. Dublette</returns>
    Public Function StartProcess(ByVal strProcessIDOrProcessname As String, ByVal oTargetID As clRowIdentifier, Optional ByVal strProcessAttribute As String = Nothing) As clProcess
        Try
            ' The Finally block re-queries the main form's follow-up list even when starting the
            ' process throws. In console-only mode there is no main form to refresh, so that step
            ' is skipped.
            Return clProcess.StartProcess(DataBlock, strProcessIDOrProcessname, oTargetID, strProcessAttribute)
        Finally
            If Not mdGlobals.ConsoleOnly Then
                mdForm.GetRunningMainForm().WiedervorlageRequery()
            End If
        End Try
    End Function

    Public Sub StartWebProcess(ByVal strProcessIDOrProcessname As String, ByVal oTarget As clRowIdentifier, Optional ByVal strProcessAttribute As String = Nothing, Optional colAdditionalTargets As List(Of clRowIdentifier) = Nothing)
        ' Starts a web process for one target and optional extra targets; unlike StartProcess it
        ' does not refresh the main form.
        clProcess.StartWebProcess(DataBlock, strProcessIDOrProcessname, oTarget, strProcessAttribute, colAdditionalTargets)
    End Sub

    ''' <summary> Die Prozessliste des angegeben Prozesstyps für die Zieleinheit abrufen
    ''' </summary>
    ''' <param name="strProcessID">Clienttabellen-Schlüssel (00) des Prozesstyps</param>
    ''' <param name="oTargetID">Eindeutiger Schlüssel des zu verarbeitenden Datensatzes</param>
    ''' <returns>Prozessliste bzw. Nothing wenn kein Prozess gefunden wurde</returns>
    Public Function GetProcess(ByVal strProcessID As String, ByVal oTargetID As clRowIdentifier) As List(Of clProcess)
        ' Returns the list of processes of the given type for the target.
        Return clProcess.GetProcess(DataBlock, strProcessID, oTargetID)
    End Function


    ''' <summary>
    ''' Eine Werbekampagne starten
    ''' </summary>
    ''' <param name="strCampaignID"></param>
    Public Sub StartCampaign(ByVal strCampaignID As String, Optional oProgress As clProgressCallback = Nothing)
        ' The campaign is loaded by ID and run with an optional progress callback.
        Dim Campaign As New clCampaign(Me.DataBlock, strCampaignID)
        Campaign.Run(oProgress)
    End Sub


    ''' <summary>
    ''' Erstellt eine Datei in einem Benutzerdefinierten Pfad
    ''' </summary>
    ''' <param name="content"></param>
    ''' <param name="strFileName">Komplettpfad, nicht Archivpfad</param>
    Public Sub SaveBinaryFile(ByVal content As Byte(), ByVal strFileName As Object)
        ' The bytes go through a clBLOB, which writes them to the full path given.
        Dim Binary As New clBLOB
        Binary.BinaryData = content
        Binary.SaveFile(MakeText(strFileName))
    End Sub

    Public Sub SaveTextFile(ByVal content, ByVal strFileName)
        ' Encoding.Unicode.GetBytes yields UTF-16 little-endian bytes without a byte-order mark.
        WriteBinaryFile(MakeText(strFileName), System.Text.Encoding.Unicode.GetBytes(MakeText(content)))
    End Sub

    ''' <summary>
    ''' Datenblock für VBA-Functions zum Überschreiben
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    Public Sub SetDataBlock(ByVal oDataBlock As clDataBlock)
        ' All later members use the new block, including DB, the query helpers and the objects
        ' created by the Get* factories.
        Me.DataBlock = oDataBlock
    End Sub

    ''' <summary> Datenblock für VBA-Skripts
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataBlock() As clDataBlock
        Return Me.DataBlock
    End Function

    Public Function CounterValue(ByVal strTableID As String) As String
        ' CreateWebLogin draws the key of each new login row from this counter for table "45".
        Return DataBlock.DataEngine.CounterValue(DataBlock, strTableID)
    End Function

    ''' <summary>
    '''  Liest Barcodes aus Bilddateien aus
    ''' </summary>
    ''' <param name="strFileName">Dateiname mit Extension</param>
    ''' <returns>Dictionary bestehend aus barcode und dem dazugehörigen Bildausschnitt</returns>
    Public Function ReadBarcodeFromImageFile(strFileName As String) As Dictionary(Of String, Image)
        Try
            Dim SJ As New clDMSTools.clScanQueue.clScanJob(strFileName)
            SJ.ReadBarcode()

            Dim result As New Dictionary(Of String, Image)
            ' Keys are the barcode data and values are left Nothing. Duplicate barcode data makes
            ' Dictionary.Add throw, and the catch below then reports the file as unreadable.
            For Each KP As KeyValuePair(Of String, DMS.clBarCodeReader.clBarCodeFound) In CType(SJ.Result, Dictionary(Of String, DMS.clBarCodeReader.clBarCodeFound))
                result.Add(KP.Value.Data, Nothing)
            Next
            Return result
        Catch ex As Exception
            ' Every failure, including reading and dictionary errors, is replaced by one exception
            ' naming the file.
            Throw New MimevelException(_TF("Die Datei {0} scheint keine gültige Grafikdatei zu sein oder konnte aus anderen Gründen nicht gescannt werden!", strFileName))
        End Try
    End Function

    ''' <summary>
    ''' Google Suche nach Adressinformationen (Übergabe wie in Standardadressfeldern
    ''' </summary>
    ''' <param name="strSearch">Suchtext</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGeoCode(ByVal strSearch As String) As String
        Try
            Dim Result As mdEService.clGeoCodeAnswer = mdEService.GetGeoCoding(strSearch)

            ' Longitude comes before latitude, joined by "|"; any failure of the geocoding call
            ' yields an empty string.
            GetGeoCode = Result.Longitude.ToString & "|" & Result.Latitude.ToString
        Catch
            GetGeoCode = ""
        End Try
    End Function

    ''' <summary>
    ''' Einblenden einer Custom Form ohne tabspezifischen Inhalt (wie asp oder link). Mittels ShowAndFill wird automatisch der fill des vorhandenen Inhalts ausgeführt (Formularaufbau siehe FillAndValidation.Doc)
    ''' </summary>
    ''' <param name="strCustomFormName">Name der Custom Form</param>
    ''' <param name="strTitle">Titel der Form</param>
    ''' <param name="oRowID">Tabelle für die das CustomForm angezeigt wird</param>
    ''' <param name="bModal">Soll das Formular modal bzw. nicht-modal angezeigt werden?</param>
    ''' <param name="strInitTag"></param>
    ''' <param name="bShowOKCancel">Sollen OK und Abbrechen Knöpfe angezeigt werden?</param>
    ''' <param name="bShowLogButton">Soll es ein Button zum zeigen der ChangeRows geben?</param>
    ''' <param name="strIconName">Name des Icons</param>
    ''' <param name="bReadOnly">Soll das CustomForm ReadOnly da liegen?</param>
    ''' <param name="bShowSaveButton">Soll es ein Save-Button geben, der nicht schliessend speichert?</param>
    Public Sub ShowCustomFormDialog(ByVal strCustomFormName As String, ByVal strTitle As String, Optional ByVal oRowID As clRowIdentifier = Nothing, Optional ByVal bModal As Boolean = False, Optional ByVal strInitTag As String = "", Optional ByVal bShowOKCancel As Boolean = False, Optional ByVal bShowLogButton As Boolean = False, Optional ByVal strIconName As String = Nothing, Optional ByVal bReadOnly As Boolean = False, Optional ByVal bShowSaveButton As Boolean = False)
        ' The form works on a clone of the data block rather than on this instance's block.
        Dim DB As clDataBlock = DataBlock.Clone("clVBA: ShowCustomFormDialog", clDataBlock.enCloneFlags.UniqueIDs)
        Dim oFrm As New frmCustomFormDialog(DB, strCustomFormName, strTitle, strInitTag, bShowOKCancel, bShowLogButton, strIconName, bReadOnly, bShowSaveButton)
        oFrm.ShowAndFill(oRowID, bModal)
    End Sub

    <Obsolete("Use New overload taking a clRowIdentifier instead")>
    Public Sub ShowCustomFormDialog(ByVal strCustomFormName As String, ByVal strTitle As String, ByVal strTableID As String, Optional ByVal bModal As Boolean = False)
        ' Obsolete overload: builds the identifier from the data block's row for the mapped table
        ' and forwards with bModal.
        Me.ShowCustomFormDialog(strCustomFormName, strTitle, DataBlock.GetRowIdentifier(mdGlobals.TableMap(strTableID)), bModal)
    End Sub

    Public Function ShowDataGridDialog(ByVal strTitle As String, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal dt As DataTable, Optional ByVal bModal As Boolean = False) As ucDataGridView
        'Constructing the XML <xml><item Type = "DataGridview" Left = "90" Top = "255" Width = "3420" Height = "7245" Name = "Grid" /></xml>
        Dim DB As clDataBlock = DataBlock.Clone("clVBA: ShowDataGridDialog", clDataBlock.enCloneFlags.UniqueIDs)

        ' Layout XML for one grid; width and height are converted from pixels to twips because the
        ' form layout is measured in twips.
        Dim xDoc = <xml>
                       <item Type="DataGridView" Left="90" Top="255" Width=<%= mdToolsPrivate.PixelsToTwipsX(nWidth) %> Height=<%= mdToolsPrivate.PixelsToTwipsY(nHeight) %> Name="Grid"/>
                   </xml>.ToString

        Dim frm As New frmCustomFormDialog(DB, xDoc, strTitle, "", False, False, Nothing, False, False)
        frm.ShowAndFill(Nothing, bModal)
        ' The grid is found through the custom-form control "ctrCF" and the name "Grid", which
        ' must match the Name in the XML above.
        Dim Dummy As ucCustomForm = CType(frm.Controls("ctrCF"), ucCustomForm)
        Dim Grid As ucDataGridView = CType(Dummy.ControlsInternal.Item("Grid"), ucDataGridView)

        Grid.Dock = DockStyle.Fill
        Grid.AutoGenerateColumns = True
        Grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Grid.MultiSelect = False
        Grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Columns are generated from the table, and the grid is returned so the caller can read
        ' the selection.
        Grid.DataSource = dt
        Grid.Refresh()

        Return Grid
    End Function

    ''' <summary>
    ''' Indexer für Skript-Einstellungen
    ''' </summary>
    ''' <param name="strTag">Tag zum Daten lesen</param>
    ''' <param name="vDefault">Optionaler Defaultwert, falls Tag nicht existiert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Property RegSetting(ByVal strTag As String, Optional ByVal vDefault As String = Nothing) As String
        Get
            ' Default property: a script can write vb("Tag") to read and vb("Tag") = value to
            ' write, both under the "Scripting" section. vDefault is returned when the tag does
            ' not exist.
            Return mdRegistry.GetSetting(strTag, vDefault, "Scripting")
        End Get
        Set(ByVal value As String)
            mdRegistry.SetSetting(strTag, value, "Scripting")
        End Set
    End Property

    ''' <summary>
    ''' Generiert einen temporären Datei Namen zum Schreiben
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetTemporaryFileName(ByVal strExtension As String) As String
        ' BuildUp turns the temporary file name object into a full path string.
        Return mdTemporaryFiles.GetTemporaryFileName(strExtension).BuildUp()
    End Function

    ''' <summary>
    ''' Schreibt eine Binärdatei 
    ''' </summary>
    ''' <param name="strFileName">Dateiname</param>
    ''' <param name="arrContentBytes">Dateiinhalt</param>
    ''' <remarks></remarks>
    Public Sub WriteBinaryFile(ByVal strFileName As String, ByVal arrContentBytes() As Byte)
        ' Writes the bytes to strFileName through the common tools module, replacing the content.
        Global.mimevel.common.mdCommonTools.WriteBinaryFile(strFileName, arrContentBytes)
    End Sub

    ''' <summary>
    ''' Kompilierung und Ausführung einer einzelnen Code Linie
    ''' </summary>
    ''' <param name="strLine">der Code</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteLine(ByVal strLine As String, Optional bNonInteractive As Boolean = False, Optional FetchData As mdBaseScripts.BaseScript.FetchDataDelegate = Nothing) As Object
        Dim R1 As Object
        Dim SL As New mdScriptEngine.clSingleLineScript(Me, strLine, "", "eAgentur.mdBaseScripts.BaseScript")
        ' The global interactive flag is saved, set to the inverse of bNonInteractive while the
        ' line runs, and restored in Finally even on error. Param* prompts inside the line follow
        ' that setting.
        Dim oldInteractiveMode = mdGlobals.InteractiveMode
        Try
            mdGlobals.InteractiveMode = Not bNonInteractive
            R1 = SL.Execute(Me, FetchData)
        Catch ex As Exception
            ' Any exception becomes Nothing, so a failing line and a line that returns Nothing
            ' look the same to the caller.
            R1 = Nothing
        Finally
            mdGlobals.InteractiveMode = oldInteractiveMode
        End Try
        Return R1
    End Function

    ''' <summary>
    ''' Startet ein Script und ruft Die Funktion auf 
    ''' </summary>
    ''' <param name="strModule">Module auf dem die Funktion liegt</param>
    ''' <param name="strFunction">Funktionsname_auf_dem_Modul (Projektname/Modulname/Funktionsname)</param>
    ''' <param name="Args">Die gegebenen Params für die aufgerufene Funktion</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteScript(ByVal strModule As String, ByVal strFunction As String, ByVal ParamArray Args As Object()) As Object
        ' Builds VB source for a class inheriting BaseScript. Its CallScriptFunction creates the
        ' class named by the second "/" segment of strModule and calls strFunction with the
        ' arguments. strModule must contain a "/", or indexing the split fails.
        Dim strScript As String = ""

        strScript = strScript _
            & "'VB.NET" & vbNewLine _
            & "Option Explicit" & vbNewLine _
            & "Imports eAgentur" & vbNewLine _
            & "Imports System" & vbNewLine _
            & "Imports Microsoft.VisualBasic" & vbNewLine

        ' The module import is written with a leading apostrophe, so it is a comment and does not
        ' affect compilation.
        If IsNotEmpty(strModule) Then strScript = strScript _
            & "'Imports " & strModule & vbNewLine

        strScript = strScript _
            & "Public Class ExecuteScript_Script" & vbNewLine _
            & "    Inherits eAgentur.mdBaseScripts.BaseScript" & vbNewLine _
            & "    Public Function CallScriptFunction() As Object" & vbNewLine _
            & "        Dim oScript As New " & strModule.Split("/"c)(1) & "(vb)" & vbNewLine _
            & "        Return oScript." & strFunction & "("

        ' Arguments are cast back from the script's variables. For ("Proj/Mod", "Calc", "x",
        ' Nothing) the call reads Calc(CType(var.Item("o0"), String), Nothing). Nested types are
        ' prefixed with their declaring type. An empty argument list produces Calc().
        For nCount As Integer = 0 To Args.GetUpperBound(0)
            If nCount > 0 Then strScript += ", "

            If Args(nCount) Is Nothing Then
                strScript += "Nothing"
            ElseIf Not Args(nCount).GetType.DeclaringType Is Nothing Then
                strScript += "CType(var.Item(""o" & nCount & """), " & Args(nCount).GetType.DeclaringType.ToString & "." & TypeName(Args(nCount)) & ")"
            Else
                strScript += "CType(var.Item(""o" & nCount & """), " & TypeName(Args(nCount)) & ")"
            End If
        Next

        strScript = strScript _
            & ")" & vbNewLine _
            & "    End Function" & vbNewLine _
            & "End Class"

        Dim SI As mdBaseScripts.BaseScript = mdGlobals.ScriptManager.GetScriptInstance(DataBlock, strScript, "clVBA.ExecuteScript", Nothing)

        ' The nested script receives a new clVBA named "VB" that shares this instance's parameter
        ' cache, so its prompts see and fill the same answers.
        SI.AddObject("VB", New clVBA(Me.DataBlock, "clVBA:ExecuteScript", ReportParamCache))

        For sCount As Integer = 0 To Args.GetUpperBound(0)
            ' Registers each argument as o0, o1 and so on, matching the names used in the
            ' generated cast expressions.
            SI.AddObject("o" & sCount, Args(sCount))
        Next

        Return SI.Run("CallScriptFunction")

    End Function

    ''' <summary>
    ''' Startet ein Script und ruft Die Funktion auf, brauch man nur bis zu fünf Params abzugeben
    ''' </summary>
    ''' <param name="strModule">Module auf dem die Funktion liegt</param>
    ''' <param name="strFunction">Funktionsname_auf_dem_Modul (Projektname/Modulname/Funktionsname)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteScript2(ByVal strModule As String, ByVal strFunction As String, Optional ByVal o1 As Object = cstrDummy, Optional ByVal o2 As Object = cstrDummy, Optional ByVal o3 As Object = cstrDummy, Optional ByVal o4 As Object = cstrDummy, Optional ByVal o5 As Object = cstrDummy) As Object
        Dim Args(4) As Object

        Args(0) = o1
        Args(1) = o2
        Args(2) = o3
        Args(3) = o4
        Args(4) = o5

        ' Scans from the last slot backwards. The first slot that is Nothing or differs from the
        ' sentinel stops the scan, and the array is cut after it. With (a, b) the scan stops at
        ' index 1 and two arguments are passed. A Nothing argument counts as given.
        For nCount As Integer = Args.GetUpperBound(0) To Args.GetLowerBound(0) Step -1
            If Args(nCount) Is Nothing OrElse Args(nCount).ToString <> cstrDummy Then
                ReDim Preserve Args(nCount)
                Exit For
            End If
        Next

        Return ExecuteScript(strModule, strFunction, Args)
    End Function

    ''' <summary> Dokument (archiviert) via E-Service einreichen.
    ''' </summary>
    ''' <param name="strFileName">Dateiname</param>
    ''' <param name="strBeNr">Benutzernummer</param>
    ''' <param name="strDescription">Beschreibung</param>
    ''' <param name="dSendDate">Versanddatum</param>
    <Obsolete("Use new overload taking a clRowIdentifier for strBeNr (contact) instead")>
    Public Function SubmitDocument(ByVal strFileName As String, ByVal strBeNr As String, ByVal strDescription As String, Optional ByVal dSendDate As Date = Nothing, Optional ByVal strPrettyFileName As String = "", Optional ByVal strMailSubject As String = "", Optional ByVal strMailBody As String = "", Optional ByVal strSMSText As String = "", Optional ByVal bSendEMail As Boolean = False, Optional ByVal bSendSMS As Boolean = False) As Integer
        ' Obsolete form addressing the recipient by number string instead of a contact identifier.
        Return mdEService.SubmitDocumentPlus(strFileName, strBeNr, strDescription, dSendDate, strPrettyFileName, strMailSubject, strMailBody, strSMSText, bSendEMail, bSendSMS)
    End Function

    ''' <summary> Dokument (archiviert) via E-Service einreichen.
    ''' </summary>
    ''' <param name="strFileName">Dateiname</param>
    ''' <param name="oContact">Kontakt</param>
    ''' <param name="strDescription">Beschreibung</param>
    ''' <param name="dSendDate">Versanddatum</param>
    Public Function SubmitDocument(ByVal strFileName As String, ByVal oContact As clRowIdentifier, ByVal strDescription As String, Optional ByVal dSendDate As Date = Nothing, Optional ByVal strPrettyFileName As String = "", Optional ByVal strMailSubject As String = "", Optional ByVal strMailBody As String = "", Optional ByVal strSMSText As String = "", Optional ByVal bSendEMail As Boolean = False, Optional ByVal bSendSMS As Boolean = False) As Integer
        ' Wraps the single contact in an array and adds an empty string and "text" as the two
        ' trailing arguments the multi-recipient form also uses.
        Return mdEService.SubmitDocumentPlus(strFileName, {oContact}, strDescription, dSendDate, strPrettyFileName, strMailSubject, strMailBody, strSMSText, bSendEMail, bSendSMS, "", "text")
    End Function

    ''' <summary> Dokument (archiviert) via E-Service einreichen.
    ''' </summary>
    ''' <param name="strFileName">Dateiname</param>
    ''' <param name="oContacts">Kontakte</param>
    ''' <param name="strDescription">Beschreibung</param>
    ''' <param name="dSendDate">Versanddatum</param>
    Public Function SubmitDocumentWithMultiRecipients(ByVal strFileName As String, ByVal oContacts As clRowIdentifier(), ByVal strDescription As String, Optional ByVal dSendDate As Date = Nothing, Optional ByVal strPrettyFileName As String = "", Optional ByVal strMailSubject As String = "", Optional ByVal strMailBody As String = "", Optional ByVal strSMSText As String = "", Optional ByVal bSendEMail As Boolean = False, Optional ByVal bSendSMS As Boolean = False) As Integer
        ' Passes the contact array directly, with the same trailing arguments as the
        ' single-contact form.
        Return mdEService.SubmitDocumentPlus(strFileName, oContacts, strDescription, dSendDate, strPrettyFileName, strMailSubject, strMailBody, strSMSText, bSendEMail, bSendSMS, "", "text")
    End Function

    Public Function FixPath(ByVal strPath As String) As String
        ' FixPath here is the path resolver used by ShellExecute, ArchiveFile and the ".editable"
        ' checks.
        Return mdTools.FixPath(strPath)
    End Function


    ''' <summary>Provisionen für die übergebenen Datensätze zum heutigen Stichtag einbuchen
    ''' </summary>
    ''' <param name="oList">Die Liste mit den Provisionen</param>
    Public Sub InsertProvision(ByVal oList As IEnumerable(Of clRowIdentifier))
        Dim oParam As mdProvision.clProvMassActionRunner.ProvRunnerData = New mdProvision.clProvMassActionRunner.ProvRunnerData
        ' Today's date is the reference date, and the mode is set to inserting provisions.
        oParam.Stichtag = Now().Date
        oParam.Type = mdProvision.clProvMassActionRunner.enCalcMode.enInsertProv

        ' The list of records is handed to the mass action, which Start then runs on this data
        ' block.
        Dim PM As New mdProvision.clProvMassAction(Me.DataBlock, Nothing, oList, oParam, False)
        PM.Start()
    End Sub

    Public Function PrintDMSLabel(oRowIdentifier As clRowIdentifier, strSubject As String, strDescription As String, dDate As Date) As clArchiveManager
        ' Subject, description and start date go into the label properties, and the archive
        ' manager of the printed label is returned.
        Dim LabelProps As New clDMSTools.clLabelProps
        LabelProps.Subject = strSubject
        LabelProps.Description = strDescription
        LabelProps.StartDate = mdTools.Coalesce(dDate, Date.Today)

        Return clDMSTools.PrintSingleLabel(Me.DataBlock, oRowIdentifier, LabelProps)
    End Function

    Public Sub OpenKdPortalForCurrentCustomerInBrowser()
        Dim strLogin As String
        Dim strLoginPWD As String = ""

        ' Reads the customer key from the main form's block, not from this instance's block. The
        ' password field 10802 is read only when it exists in the field map.
        strLogin = MakeText(mdGlobals.MainForm.DataBlock.GetFieldDataExt("10000"))
        If mdGlobals.FieldMap.ContainsKey("10802") Then
            strLoginPWD = MakeText(mdGlobals.MainForm.DataBlock.GetFieldData("10802"))
        End If

        Dim bWebLogin As Boolean = False
        ' GetWebLogin may replace strLogin and strLoginPWD through its ByRef parameters with the
        ' chosen web login's key and password.
        Dim kvWebLoginPair As Pair(Of clRowData, clRowData) = GetWebLogin(bWebLogin, strLoginPWD, strLogin, "10", MakeText(mdGlobals.MainForm.DataBlock.GetFieldData("10999")))

        ' Web logins exist but none was chosen, through cancel or no usable candidate, so nothing
        ' is opened.
        If bWebLogin AndAlso kvWebLoginPair Is Nothing Then Exit Sub

        Dim strLoginForEmployee As String = Nothing
        ' With an impersonation pair, the impersonation row's key is passed as the employee login
        ' to the link request.
        If kvWebLoginPair IsNot Nothing AndAlso kvWebLoginPair.Value IsNot Nothing Then
            strLoginForEmployee = kvWebLoginPair.Value.Key
        End If

        ' A link is requested only with both a login and a password; the returned link is opened
        ' with the shell "open" verb.
        If strLogin <> "" Then
            If IsNotEmpty(strLoginPWD) Then
                Try
                    Dim strWebLink As String = mdEService.GetEAgenturKundenWebLink(strLogin, strLoginPWD, bWebLogin, strLoginForEmployee, True)
                    If (IsNotEmpty(strWebLink)) Then
                        mdTools.ShellExecute("open", strWebLink, Nothing)
                    Else
                        mdTracer.TraceInfo("LoginLink für Kunde " & strLogin & " konnte nicht abgerufen werden.")
                    End If

                Catch eSOAP As WebException
                    ' For web errors the response body of the failed request is shown as detail.
                    mdTools.ShowError(CType(Nothing, mdGlobals.clFormWrapper), _T("Die Stellvertretende Authorisierung ist fehlgeschlagen"), clInetTransfer.ReadResponse(eSOAP.Response))
                Catch ex As Exception
                    mdTools.ShowError(ex)
                End Try
            Else
                MessageBox.Show(_T("Der ausgewählte Kunde hat kein Passwort"))
            End If
        End If
    End Sub

    Public Sub OpenVPPortalForCurrentCarerInBrowser()
        Dim strLogin As String
        Dim strLoginPWD As String = ""
        ' Same flow as the customer portal, using fields 50000, 50802 and 50999 of the carer
        ' record.
        strLogin = MakeText(mdGlobals.MainForm.DataBlock.GetFieldDataExt("50000"))

        If mdGlobals.FieldMap.ContainsKey("50802") Then
            strLoginPWD = MakeText(mdGlobals.MainForm.DataBlock.GetFieldData("50802"))
        End If

        ' The mandant string is built before GetWebLogin can replace strLogin, so it keeps the
        ' carer's own key even when a web login's key is used to log in.
        Dim strMandant As String = Settings().DBProps.UID.Value & "/" & strLogin

        Dim bWebLogin As Boolean = False
        Dim kvWebLoginPair As Pair(Of clRowData, clRowData) = GetWebLogin(bWebLogin, strLoginPWD, strLogin, "50", MakeText(mdGlobals.MainForm.DataBlock.GetFieldData("50999")))

        If bWebLogin AndAlso kvWebLoginPair Is Nothing Then Exit Sub

        Dim strLoginForEmployee As String = Nothing
        If kvWebLoginPair IsNot Nothing AndAlso kvWebLoginPair.Value IsNot Nothing Then
            strLoginForEmployee = kvWebLoginPair.Value.Key
        End If

        If Not strLogin = "" Then
            If IsNotEmpty(strLoginPWD) Then
                Try
                    Dim strWebLink As String = mdEService.GetEAgenturWebLinkNeu(strLogin, strMandant, strLoginPWD, bWebLogin, strLoginForEmployee, True)
                    If (IsNotEmpty(strWebLink)) Then
                        mdTools.ShellExecute("open", strWebLink, Nothing)
                    Else
                        mdTracer.TraceInfo("LoginLink für Vermittler " & strLogin & " konnte nicht abgerufen werden.")
                    End If

                Catch eSOAP As WebException
                    mdTools.ShowError(CType(Nothing, mdGlobals.clFormWrapper), _T("Die Stellvertretende Authorisierung ist fehlgeschlagen"), clInetTransfer.ReadResponse(eSOAP.Response))
                Catch ex As Exception
                    mdTools.ShowError(ex)
                End Try
            Else
                MessageBox.Show(_T("Der ausgewählte Vermittler hat kein Passwort"))
            End If
        End If
    End Sub

    'Funktion zum Abholen der Weblogins für ein Ziel
    Private Function GetWebLoginRows(strTargetKey As String, strTargetTable As String, strTargetOwner As String) As List(Of clRowData)
        ' Returns web-login rows for the target key, owner and table whose field 45808 is False.
        Dim sQuery As New clSQLQueryNew(xtbl.WL.Table)

        sQuery.Where.AddSimplePart("45807", strTargetKey)
        sQuery.Where.AddSimplePart("45999", strTargetOwner)
        sQuery.Where.AddSimplePart("45803", strTargetTable)
        sQuery.Where.AddSimplePart("45808", False)

        Return sQuery.GetRowDataList(Me.DataBlock)
    End Function


    ''' <summary>
    ''' Funktion zum ermitteln der zu wählenden Web Logins, für einen Weblogin von einer bestimmten Art
    ''' </summary>
    ''' <param name="bWebLogin">Ausgangs und Ergebnis, ob als WebLogin oder nicht authorisiert wird</param>
    ''' <param name="strPWD">Ausgangs und Ergebnis Kennwort für Weblogin</param>
    ''' <param name="strTargetKey">primary key of the WebLogin</param>
    ''' <param name="strTargetTable">strTargetTable, '10 or '50</param>
    ''' <param name="strTargetOwner">owner of the template</param>
    ''' <returns> Pair of WL and OR row objects</returns>
    Public Function GetWebLogin(ByRef bWebLogin As Boolean, ByRef strPWD As String, ByRef strTargetKey As String, ByVal strTargetTable As String, ByVal strTargetOwner As String) As Pair(Of clRowData, clRowData)
        Dim arrORRows As List(Of clRowData) = GetWebLoginRows(strTargetKey, strTargetTable, strTargetOwner)
        ' bWebLogin becomes True as soon as any web-login row exists for the target, even if none
        ' is finally chosen.
        bWebLogin = (arrORRows.Count > 0)

        Dim oPair As Pair(Of clRowData, clRowData) = Nothing

        If bWebLogin Then

            ' Rows with an empty field 45810 are direct logins. Rows with 45810 set are
            ' impersonations, a link CreateWebLogin creates and DeleteWebLogin resolves.
            Dim arrWLRows As List(Of clRowData) = arrORRows.FindAll(Function(oRow As clRowData) oRow.FieldData("45810").Empty)

            Dim arrList As New List(Of String)
            If arrWLRows.Count > 1 Then
                arrList.Clear()
                arrWLRows.ForEach(Sub(oWebLoginRow As clRowData)
                                      arrList.Add(_TF("{0}, ID: {1}", oWebLoginRow.FieldData("45804").ValueString, oWebLoginRow.Key))
                                  End Sub)
                arrList.Add(_T("Abbruch"))

                ' Offers one button per login plus a cancel button at the end.
                Dim result = mdTools.ShowInfo(Nothing, _T("Mehrere WebLogins"), _T("Es sind mehrere WebLogins vorhanden. Welcher Login soll verwendet werden?"), , , arrList.ToArray)

                ' The dialog result is read as 1000 times the 1-based button position, so 2000
                ' selects the second row. The cancel button's position equals the row count.
                Dim n = result \ 1000 - 1

                If n = arrWLRows.Count Then ' Abbruch selected
                    Return Nothing
                End If

                oPair = New Pair(Of clRowData, clRowData)(arrWLRows(n), Nothing)
            ElseIf arrWLRows.Count = 1 Then
                'Genau einen Login für den Elternlogin gefunden. Impersonations gibt es daher keine.
                oPair = New Pair(Of clRowData, clRowData)(arrWLRows(0), Nothing)
            Else

                'Alle gefundenen Eltern-IDs in einem Array
                Dim arrORIDs As New List(Of String)

                ' No direct login: collect the parent IDs that the target's impersonation rows
                ' point to.
                For Each Row As clRowData In arrORRows
                    arrORIDs.Add(Row.FieldData("45810").ValueString)
                Next

                'Wenn es den gewünschten Login nicht gibt, versuche ein anderes Impersonation
                Dim sQuery As New clSQLQueryNew(xtbl.WL.Table)
                ' Candidates are logins with one of those IDs and the same owner that are not
                ' impersonations and whose field 45808 is False. Their joined address must carry a
                ' value in B0821 for table 10 or B0822 for any other table.
                sQuery.From.AddTable(xtbl.AD.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                sQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("45000", arrORIDs.ToArray))
                sQuery.Where.AddSimplePart("45999", strTargetOwner)
                sQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("45810"))
                sQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionEmptyOrNull(If(strTargetTable = "10", "B0821", "B0822")).GetSQL()))
                sQuery.Where.AddSimplePart("45808", False)

                Dim arrALRows As List(Of clRowData) = sQuery.GetRowDataList(Me.DataBlock)

                If arrALRows.Count > 0 Then

                    arrList.Clear()

                    arrALRows.ForEach(Sub(oWebLoginRow As clRowData)
                                          arrList.Add(_TF("{0}, ID: {1}", oWebLoginRow.FieldData("45804").ValueString, oWebLoginRow.Key))
                                      End Sub)
                    arrList.Add(_T("Abbruch"))

                    Dim strHint As String = _T("Kein echter Weblogin vorhanden.")

                    Dim strContent As String = ""
                    ' The wording differs below a fixed middleware version; there the portal
                    ' navigation to the target is mentioned.
                    If mdEService.GetMwVersion() < New Version(1, 0, 6234) Then
                        strContent = _TF("Es sind für diesen {0} keine Logins vorhanden die verwendet werden können." & vbNewLine &
                        "Es wurden stattdessen Logins gefunden, der für diesen {0} handeln können (Navigation zum {0} über das Portal möglich)." & vbNewLine &
                        "Welcher soll verwendet werden?", If(strTargetTable = "10", _T("Kunden"), _T("Betreuer")))

                    Else
                        strContent = _TF("Es sind für diesen {0} keine Logins vorhanden die verwendet werden können." & vbNewLine &
                        "Es wurden stattdessen Logins gefunden, der für diesen {0} handeln kann." & vbNewLine &
                        "Welcher soll verwendet werden?", If(strTargetTable = "10", _T("Kunden"), _T("Betreuer")))

                    End If

                    Dim result = mdTools.ShowInfo(Nothing, strHint, strContent, , , arrList.ToArray)

                    ' Same button decoding as above: 1000 times the position, with cancel as the
                    ' last entry.
                    Dim n = result \ 1000 - 1

                    If n = arrALRows.Count Then ' Abbruch selected
                        Return Nothing
                    End If


                    Dim oRowBestfitWebLogin As clRowData = arrALRows(n)

                    ' Older middleware gets the chosen login alone. Newer middleware also gets the
                    ' target's impersonation row pointing at it, whose key the portal functions
                    ' pass as the employee login.
                    If mdEService.GetMwVersion() < New Version(1, 0, 6234) Then
                        oPair = New Pair(Of clRowData, clRowData)(oRowBestfitWebLogin, Nothing)

                    Else

                        ' The ByRef parameters are copied to locals because a VB lambda cannot
                        ' capture ByRef parameters.
                        Dim strTheRealTargetKey = strTargetKey
                        Dim strTheRealTargetTable = strTargetTable

                        oPair = New Pair(Of clRowData, clRowData)(oRowBestfitWebLogin, arrORRows.Find(Function(oTestWebLoginRow As clRowData) oTestWebLoginRow.FieldData("45810").ValueString = oRowBestfitWebLogin.Key AndAlso
                                                                                                                  oTestWebLoginRow.FieldData("45807").ValueString = strTheRealTargetKey AndAlso
                                                                                                                  oTestWebLoginRow.FieldData("45803").ValueString = strTheRealTargetTable))
                    End If
                Else
                    ' No candidate at all: the user is informed and the pair stays Nothing.
                    mdTools.ShowInfo(CType(Nothing, clFormWrapper), _T("Kein echter Weblogin vorhanden."), _T("Es wurde kein passender Weblogin, mit dem sich eingeloggt werden kann, gefunden."))
                End If

            End If

            ' On success the caller's key and password are replaced by those of the chosen login
            ' row; field 45805 holds the password.
            If oPair IsNot Nothing Then strTargetKey = oPair.Key.Key
            If oPair IsNot Nothing Then strPWD = oPair.Key.FieldData("45805").ValueString

        End If

        Return oPair
    End Function

    Public Function GetAdresse(ByVal strMuster As String, ByVal strID As String, Optional ByVal nVerwendungBitNo As Integer = 1, Optional ByVal nVerwendungOptionalBitNo As Integer = -1, Optional ByVal strProdukt As String = Nothing, Optional ByVal strVertragsNr As String = Nothing) As String
        ' Builds an address string from the pattern for the given ID, with the usage bits, product
        ' and contract number passed through to clAddress.
        Return clAddress.GetAddress(Me.DataBlock, strMuster, strID, nVerwendungBitNo, nVerwendungOptionalBitNo, strProdukt, strVertragsNr)
    End Function

    Public ReadOnly Property DefaultPrinter As String
        Get
            ' Nothing also compares equal to "" in VB, so an unset global printer falls back to
            ' the print job's default as well.
            Dim strPrinter As String = mdGlobals.CurrentPrinter

            If strPrinter = "" Then
                strPrinter = clPrintJob.GetDefaultPrinter
            End If

            Return strPrinter
        End Get
    End Property


    Public Sub CreateVCardFromIdentifiers(ByVal colRowIdentifiers As List(Of clRowIdentifier), Optional ByVal strFilePath As String = Nothing)
        Dim sBuilder As New StringBuilder

        For Each oRowIdentifier As clRowIdentifier In colRowIdentifiers
            ' Each record is loaded through GetRow and wrapped as an address to fill one card.
            Dim oRow As clRowData = Me.DataBlock.GetRow(oRowIdentifier, True, False)

            Dim oAdresse As New clAddress(Me.DataBlock, oRow)

            sBuilder.AppendLine("BEGIN:VCARD")
            sBuilder.AppendLine("VERSION:3.0")
            ' N holds last and first name separated by ";", and FN joins them with a space.
            sBuilder.AppendLine("N:" & MakeText(oAdresse.Nachname) & ";" & MakeText(oAdresse.Vorname))
            sBuilder.AppendLine("FN:" & MakeText(oAdresse.Vorname) & " " & MakeText(oAdresse.Nachname))
            sBuilder.AppendLine("ORG:" & MakeText(oAdresse.Firma))
            sBuilder.AppendLine("URL:" & MakeText(oAdresse.Web1))
            sBuilder.AppendLine("EMAIL;TYPE=INTERNET:" & MakeText(oAdresse.EMail1))
            sBuilder.AppendLine("TEL;TYPE=VOICE:" & MakeText(oAdresse.Tel1))
            sBuilder.AppendLine("TEL;TYPE=CELL:" & MakeText(oAdresse.MobilTel1))
            sBuilder.AppendLine("TEL;TYPE=FAX:" & MakeText(oAdresse.Fax1))
            ' ADR fields are post box, extended address, street, city, region, zip and country;
            ' post box, extended address and region are left empty.
            sBuilder.AppendLine("ADR;TYPE=INTL:" & ";;" & MakeText(oAdresse.Strasse) & ";" & MakeText(oAdresse.Wohnort) & ";;" & MakeText(oAdresse.PLZ) & ";" & MakeText(oAdresse.Land))
            sBuilder.AppendLine("END:VCARD")
            ' A blank line follows each card.
            sBuilder.AppendLine()
        Next

        Try
            If IsNotEmpty(strFilePath) Then

                ' An existing file is overwritten only after the user confirms with OK.
                If Not System.IO.File.Exists(strFilePath) OrElse MsgBox(_T("Die genannte Datei existiert bereits." & vbNewLine &
                             "Soll diese überschreiben werden?"),
                             MsgBoxStyle.OkCancel,
                             _T("Datei existiert bereits.")) = MsgBoxResult.Ok Then
                    mdAutoUpdate.TryKill(strFilePath, 3) ' inclusive readonly
                    ' File.WriteAllText writes UTF-8 without a byte-order mark.
                    System.IO.File.WriteAllText(strFilePath, sBuilder.ToString)
                End If
            Else


                ' Without a path the user picks a target; cancelling the dialog writes nothing.
                Dim DLG As New SaveFileDialog
                DLG.Filter = "VCard (*.vcard)|*.vcard"
                DLG.RestoreDirectory = True

                If DLG.ShowDialog() = DialogResult.OK Then

                    Dim WriteStream As New System.IO.StreamWriter(DLG.OpenFile)

                    If WriteStream IsNot Nothing Then
                        WriteStream.Write(sBuilder.ToString)
                        WriteStream.Close()
                    End If
                End If

            End If
        Catch ex As Exception
            ' Any error while writing is shown to the user instead of being thrown to the script.
            mdTools.ShowError(ex)
        End Try
    End Sub
    Public Function ShowEditQuery(ByVal strCode As String) As String
        ' Instance form that passes this data block to the shared editor.
        Return ShowEditQuery(Me.DataBlock, strCode)
    End Function

    ''' <summary>
    ''' Die Standardroutine zum Editieren einer SQL Abfrage. damit der Programmierer alle verfügbaren Tabellen und Felder sieht um eine Abfrage zu bauen.
    ''' </summary>
    ''' <param name="oDataBlock">übergeordneter Datenblock</param>
    ''' <param name="strCode">Der Code der zuvor dagestanden ist</param>
    ''' <returns>Der neue Inhalt</returns>
    Friend Shared Function ShowEditQuery(ByVal oDataBlock As clDataBlock, ByVal strCode As String) As String
        ' The new SQL designer opens for an empty query when the setting is on, or for code
        ' carrying the marker. With the setting off, a Nothing strCode reaches strCode.Contains
        ' and throws, so a new query should be passed as an empty string.
        If (String.IsNullOrEmpty(strCode) AndAlso mdGlobals.Settings.DBProps.UseNewQueryDesigner.Value) OrElse strCode.Contains("--GeneratedBySqlDesignerV2") Then 'Leerer Report
            If Not mdTools.KeyIsDown(Keys.ShiftKey) Then
                ' The text after the marker is the designer's saved XML. For "SELECT 1" followed
                ' by a newline and "--GeneratedBySqlDesignerV2<q/>", the designer reopens with
                ' "<q/>".
                Dim xDoc As Xml.Linq.XDocument = If(String.IsNullOrEmpty(strCode), Nothing, Xml.Linq.XDocument.Parse(strCode.Split({"--GeneratedBySqlDesignerV2"}, StringSplitOptions.None)(1)))
                Dim Designer As New frmSqlDesigner(oDataBlock, True, xDoc)
                ' On OK the new SQL, a newline, the marker and the designer XML are joined, so the
                ' next edit can reopen the designer. Cancel returns the code unchanged.
                If Designer.ShowDialog() = DialogResult.OK Then
                    '#69243 - Hinweis zum DesignerOutput in Code
                    Return Designer.SqlResult + vbNewLine + "--GeneratedBySqlDesignerV2" + Designer.XmlResult
                Else
                    Return strCode
                End If
            End If
        End If

        ' Holding Shift skips both designers. Marker code opened with Shift therefore reaches the
        ' plain editor.
        If (String.IsNullOrEmpty(strCode) OrElse strCode.Contains("-- AutoGenerated")) And Not mdTools.KeyIsDown(Keys.ShiftKey) Then
            Dim frm As New frmQueryDesigner(oDataBlock)

            If String.IsNullOrEmpty(strCode) Then
                frm.ShowDialog()
                strCode = frm.GetCode
            Else
                frm.EditFile(mdGlobals.GetMainForm()?.Form, strCode, "SQL", "Abfrage editieren")
                strCode = frm.GetCode
            End If
        Else
            Dim frm As New frmEditor(oDataBlock)

            ' Plain editor: OK returns the edited code, anything else returns the original.
            If frm.EditFile(strCode, "SQL", _T("Abfrage editieren")) = DialogResult.OK Then
                ShowEditQuery = frm.GetCode
                Exit Function
            End If
        End If

        Return strCode
    End Function

    ''' <summary>
    ''' Überprüft ob zu einer archivierten PDF eine Editierbare Version existiert.
    ''' </summary>
    ''' <param name="strPdfPath"></param>
    ''' <returns></returns>
    Public Function CanEditArchivedPdf(ByVal strPdfPath As String) As Boolean
        ' The editable version is a sibling file with ".editable" appended to the full name, so
        ' "a.pdf" is paired with "a.pdf.editable".
        Return System.IO.File.Exists(FixPath(strPdfPath) & ".editable")
    End Function

    Public Sub OpenPrintPreviewWithExistingDocument(ByVal strPdfPath As String)
        ' Opens the preview from the ".editable" sibling of the resolved PDF path, the same file
        ' CanEditArchivedPdf checks for.
        frmPrintPreview.ShowInitWithExistingDocument(FixPath(strPdfPath) & ".editable")
    End Sub

    ''' <summary>
    ''' Ausführung von einfachem XText Code mit Fetch Data Delegate zum XTextParsing
    ''' </summary>
    ''' <param name="strXText"></param>
    ''' <param name="FetchData"></param>
    ''' <returns></returns>
    Public Function ExecuteXText(ByVal strXText As String, Optional FetchData As mdBaseScripts.BaseScript.FetchDataDelegate = Nothing) As String
        ' Both ExecuteXText overloads run the text against this data block. Fields come from the
        ' optional FetchData delegate here and from a given row in the second form.
        Return mdGlobals.ExecuteXText(Me.DataBlock, strXText, FetchData)
    End Function

    ''' <summary>
    ''' Ausführung von einfachem XText Code mit Rowdata
    ''' </summary>
    ''' <param name="strXText"></param>
    ''' <param name="rdRow"></param>
    ''' <returns></returns>
    Public Function ExecuteXText(ByVal strXText As String, ByVal rdRow As clRowData) As String
        Return mdGlobals.ExecuteXText(Me.DataBlock, strXText, rdRow)
    End Function
    ''' <summary>Erstellen eines Supporttickets
    ''' </summary>
    ''' <param name="strBetreff">Zu verwendeder Betreff, wird Invalid Arugement Exception geworfen, ist dieser leer</param>
    ''' <param name="strBeschreibung">Zu verwendene Beschreibung, wird Invalid Arugement Exception geworfen, wenn diese Leer ist. (Bei Zeilenumbrüchen aufpassen, es kommt auch vb.newline rein)</param>
    ''' <param name="oTimeToCheckASimilarTicketExists">Angabe eines Timespan in welchem Zeitraum nach einem Ticket mit gleichem Betreff gesucht wird. Default 1 Stunde</param>
    ''' <param name="strCategory">Kategorie für Ticket</param>
    Public Function CreateSupportTicket(ByVal strBetreff As String, strBeschreibung As String, Optional ByVal oTimeToCheckASimilarTicketExists As TimeSpan? = Nothing, Optional ByVal strCategory As String = Nothing) As Integer
        ' Forwards subject, description, the optional duplicate-search window and the category to
        ' clTicket with this data block.
        Return clTicket.CreateSupportTicket(DataBlock, strBetreff, strBeschreibung, oTimeToCheckASimilarTicketExists, strCategory)
    End Function

    ''' <summary>
    ''' Eine Zufälligen Mnemonics für den einsatz in EAwallets ausgeben
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCryptoMnemonics() As String
        ' Returns a random mnemonic phrase from clWalletTools.
        Return clWalletTools.RandomMnemonics()
    End Function

    Public Sub CreateWebLogin(riAddress As clRowIdentifier, riTarget As clRowIdentifier, Optional strSourceLoginnameFieldID As String = Nothing)
        ' Only targets in tables 10 and 50 are handled; other identifiers return without any
        ' effect.
        If mdTools.IsOneOf(riTarget.TableID, "10", "50") Then
            Dim strSQL As String = "
					SELECT COUNT(*)
					FROM Agentur_WL_WebLogins
                    WHERE WL_AddressId = @AddressId
						AND WL_TargetTable = @TargetTable
						AND WL_TargetKey = @TargetId
						AND WL_Owner = @TargetOwner
			   "

            Dim lstParams As New List(Of System.Data.Common.DbParameter)
            lstParams.Add(DBLayer.NewParameter("AddressId", riAddress.Key))
            lstParams.Add(DBLayer.NewParameter("TargetTable", riTarget.TableID))
            lstParams.Add(DBLayer.NewParameter("TargetId", riTarget.Key))
            lstParams.Add(DBLayer.NewParameter("TargetOwner", riTarget.Owner))

            ' Counts logins that already link this address to this exact target; any hit shows an
            ' error and saves nothing.
            Dim nCount As Integer = MakeInt(DataBlock.GetDataEngine.GetValueFromQuery(strSQL, False, lstParams.ToArray))

            If nCount > 0 Then
                mdTools.ShowError(_T("Login existiert bereits"))
            Else
                Dim AD_Row As clRowData = DataBlock.QueryRow(riAddress, False)
                Dim TR_Row As clRowData = DataBlock.QueryRow(riTarget, False)

                ' The new row's key comes from the counter for table 45 and takes the target's
                ' owner.
                Dim LoginId As clRowIdentifier = New clRowIdentifier(CounterValue("45"), riTarget.Owner, "45")
                Dim WL_Row As New clRowData(LoginId)
                WL_Row.Status = clRowData.enRowStatus.enPreparedForAdding
                WL_Row.SetFieldData("45803", riTarget.TableID) 'Ziel Table (CA / KD)
                WL_Row.SetFieldData("45807", riTarget.Key) 'Ziel ID
                WL_Row.SetFieldData("456B0", riAddress.Key)

                ' Looks for an existing direct login of the same address for the same target table
                ' and owner, for any target key; GetRowDataFromQuery takes the first such row.
                strSQL = "
						SELECT *
						FROM Agentur_WL_WebLogins
                        WHERE WL_AddressId = @AddressId
							AND WL_TargetTable = @TargetTable
							AND WL_Owner = @TargetOwner
							AND IsNull(WL_ImpersonationFor, '') = '' 
					"

                lstParams = New List(Of System.Data.Common.DbParameter)
                lstParams.Add(DBLayer.NewParameter("AddressId", riAddress.Key))
                lstParams.Add(DBLayer.NewParameter("TargetTable", riTarget.TableID))
                lstParams.Add(DBLayer.NewParameter("TargetOwner", riTarget.Owner))

                Dim TP_Row As clRowData = DataBlock.GetDataEngine.GetRowDataFromQuery(strSQL, lstParams.ToArray())

                ' No existing login: create a stand-alone login with its own credentials.
                If TP_Row Is Nothing Then

                    If IsNotEmpty(strSourceLoginnameFieldID) Then
                        If mdGlobals.FieldMap.ContainsKey(strSourceLoginnameFieldID) Then
                            ' An optional source field decides the login name. An address field
                            ' (table B0) is read from the address row, and a field of table 10 or
                            ' 50 from the target row. Other tables throw ArgumentException, and a
                            ' field missing from the map throws FieldNotFoundException.
                            Select Case mdGlobals.FieldMap(strSourceLoginnameFieldID).TableID
                                Case "B0"
                                    WL_Row.SetFieldData("45804", AD_Row.FieldData(strSourceLoginnameFieldID))
                                Case "10", "50"
                                    WL_Row.SetFieldData("45804", TR_Row.FieldData(strSourceLoginnameFieldID))
                                Case Else
                                    Throw New ArgumentException(strSourceLoginnameFieldID & " has wrong table for sourceloginnamefield")
                            End Select
                        Else
                            Throw New mdFieldmap.FieldMap.FieldNotFoundException("Die FieldID " & strSourceLoginnameFieldID & " existiert nicht in der Fieldmap!")
                        End If
                    End If

                    ' The password field receives a fresh activation code valid for 30 days, and
                    ' 45815 is set to True.
                    WL_Row.SetFieldData("45805", GetActivationCode(30))
                    WL_Row.SetFieldData("45815", True)

                    If mdGlobals.FieldMap.ContainsKey("45606") AndAlso mdGlobals.FieldMap.ContainsKey("B0606") Then
                        WL_Row.SetFieldData("45606", AD_Row.FieldData("B0606"))
                    End If

                    ' The login name in 45804 is taken from the address's B0821 for table 10 or
                    ' B0822 for table 50. It goes through 45802 when that field exists in the map.
                    If mdGlobals.FieldMap.ContainsKey("45802") Then
                        If riTarget.TableID = "10" Then
                            WL_Row.SetFieldData("45802", AD_Row.FieldData("B0821").ValueString)
                        ElseIf riTarget.TableID = "50" Then
                            WL_Row.SetFieldData("45802", AD_Row.FieldData("B0822").ValueString)
                        End If
                        WL_Row.SetFieldData("45804", WL_Row.FieldData("45802").ValueString)
                    Else
                        WL_Row.SetFieldData("45804", If(riTarget.TableID = "10", AD_Row.FieldData("B0821").ValueString, AD_Row.FieldData("B0822").ValueString))
                    End If

                    WL_Row.Save(DataBlock)

                Else
                    ' Field "<table>6B0" of the target, e.g. "106B0" for table 10, is compared
                    ' with the address key. A match means the address is the target's postal
                    ' address, so the existing login's credential fields are copied onto the new
                    ' row.
                    If TR_Row.FieldData(riTarget.TableID & "6B0").ValueString = riAddress.Key Then 'Wenn die Adresse die Postadresse für den Betreuer/Kunde ist, dann lieber kopieren.
                        WL_Row.SetFieldData("45805", TP_Row.FieldData("45805"))
                        WL_Row.SetFieldData("45804", TP_Row.FieldData("45804"))
                        WL_Row.SetFieldData("45809", TP_Row.FieldData("45809"))
                        WL_Row.SetFieldData("45815", TP_Row.FieldData("45815"))
                        WL_Row.SetFieldData("45813", TP_Row.FieldData("45813"))
                        WL_Row.SetFieldData("45811", TP_Row.FieldData("45811"))
                        WL_Row.SetFieldData("45812", TP_Row.FieldData("45812"))
                        WL_Row.Save(DataBlock)


                        'Impersonations von Elterlogin mitkopieren
                        strSQL = "
								SELECT *
								FROM Agentur_WL_WebLogins
                                WHERE WL_Owner = @Owner
							        AND (WL_ID = @ParentLoginId Or WL_ImpersonationFor = @ParentLoginId)
						       "
                        lstParams = New List(Of System.Data.Common.DbParameter)
                        lstParams.Add(DBLayer.NewParameter("Owner", TP_Row.Identifier.Owner))
                        lstParams.Add(DBLayer.NewParameter("ParentLoginId", TP_Row.Identifier.Key))

                        ' The query matches the old parent itself as well as its impersonations.
                        ' The old parent and each of its impersonations are pointed at the new row
                        ' and have their credential fields cleared, so the new row becomes the
                        ' parent holding the credentials.
                        For Each Impersonation As clRowData In clDataEngine.GetRowDataList(DataBlock, strSQL, lstParams.ToArray)
                            Impersonation.SetFieldData("45810", WL_Row.Key)
                            Impersonation.SetFieldData("45805", Nothing)
                            Impersonation.SetFieldData("45804", Nothing)
                            Impersonation.SetFieldData("45809", Nothing)
                            Impersonation.SetFieldData("45815", Nothing)
                            Impersonation.SetFieldData("45813", Nothing)
                            Impersonation.SetFieldData("45811", Nothing)
                            Impersonation.SetFieldData("45812", Nothing)
                            Impersonation.Save(DataBlock)
                        Next
                    Else 'Adresse passt nicht zum Ziel -> Impersonation anlegen
                        ' Otherwise the new row is saved as an impersonation of the existing login
                        ' and carries no credentials of its own.
                        WL_Row.SetFieldData("45810", TP_Row.Identifier.Key)
                        WL_Row.Save(DataBlock)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Löscht einen Weblogin. 
    ''' </summary>
    ''' <param name="ri">Identifier des zu löschenden Weblogins.</param>
    ''' <returns>Ergebnis des Löschversuchs.</returns>
    Public Function DeleteWebLogin(ByVal ri As clRowIdentifier) As clDataEngine.enDataChangeResult
        ' The row is read before its role assignments are removed, because its fields decide the
        ' path below.
        Dim DeletingRow = DataBlock.QueryRow(ri, False)
        'Rollen Zuordnungen Loeschen
        Dim SelectStmt As New clSQLQueryNew(xtbl.UL.Table)
        SelectStmt.Where.AddSimplePart("44645", ri.Key)
        SelectStmt.Where.AddSimplePart("44999", ri.Owner)

        ' Role assignment rows whose field 44645 equals the login key and whose field 44999 equals
        ' its owner are collected and deleted in one bulk save.
        Dim ObjectsToSave As New clRowObjectsBulk
        For Each row As clRowData In SelectStmt.GetRowDataList(Me.DataBlock)
            row.DeleteBulk(ObjectsToSave)
        Next

        ObjectsToSave.Save(Me.DataBlock, Nothing, Nothing, True)

        ' An impersonation, with field 45810 set, is deleted directly, since no other login
        ' depends on its credentials.
        If IsNotEmpty(DeletingRow.FieldData("45810").ValueString) Then
            Return Me.DataBlock.GetDataEngine.DeleteRecord(DataBlock, DeletingRow)
        End If

        Dim strSQL As String = "
								SELECT *
								FROM Agentur_WL_WebLogins
								WHERE WL_Owner = @Owner
									AND WL_ImpersonationFor = @ParentLoginId
								ORDER BY WL_ImpersonationFor ASC
							   "
        Dim lstParams As New List(Of System.Data.Common.DbParameter)
        lstParams.Add(DBLayer.NewParameter("Owner", ri.Owner))
        lstParams.Add(DBLayer.NewParameter("ParentLoginId", ri.Key))

        ' For a parent login, the first impersonation found takes over credential fields 45805,
        ' 45804, 45809, 45813, 45811 and 45812 before the parent is deleted. Without an
        ' impersonation the parent is simply deleted.
        Dim Impersonation As clRowData = DataBlock.GetDataEngine.GetRowDataFromQuery(strSQL, lstParams.ToArray())
        If Impersonation Is Nothing Then
            Return Me.DataBlock.GetDataEngine.DeleteRecord(DataBlock, DeletingRow)
        Else
            Impersonation.SetFieldData("45805", DeletingRow.FieldData("45805"))
            Impersonation.SetFieldData("45804", DeletingRow.FieldData("45804"))
            Impersonation.SetFieldData("45809", DeletingRow.FieldData("45809"))
            Impersonation.SetFieldData("45813", DeletingRow.FieldData("45813"))
            Impersonation.SetFieldData("45811", DeletingRow.FieldData("45811"))
            Impersonation.SetFieldData("45812", DeletingRow.FieldData("45812"))
            Impersonation.Save(DataBlock)
            Return Me.DataBlock.GetDataEngine.DeleteRecord(DataBlock, DeletingRow)
        End If
    End Function
End Class
