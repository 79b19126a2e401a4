' Models one configurable action on a process state transition and carries out the work it
' describes. Its FieldID-mapped properties hold the configuration, and Parameter is reused: a
' script name for script, immediate and timeout actions, or a report list with options for report
' actions. CheckExternalConditions decides whether the transition may fire by running the
' attribute, SQL and script checks in that order. ExecuteActionScript, ExecuteActionPrint and
' StartForeignProcess perform the action. Each method that runs a script, starts a process or
' prints first pushes an "entity:key" suffix onto the session user and pops it again in a Finally
' block, so the suffix is removed even on early return or exception.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports mimevel.common.Exceptions
Imports eAgentur.Net
Imports eAgentur.Net.Tools.TaskDialog
Imports OutputPro.Core

Partial Public Class clProcessAction : Inherits clRowObjectsBase

    '################################################################################
    '#
    '#	Datenblock-Objekt: Vorgang --> Eigenschaft einer Aktion an einem Vorgangs-Zustandsübergang
    '#	
    '################################################################################


    'Verknüpfung zur eAgentur XML DB Struktur [Tabellen <-> Property-Klassen]
    Public Const c_strRecipientTable As String = "RecipientTable"

#Region "Klassen-Eigenschaften"

    'Type: A2  ID: PA
    Public Overrides ReadOnly Property TableID() As String
        Get
            ' Fixed table identifier for process-action rows, returned from the base class's
            ' overridable TableID.
            Return "A2"
        End Get
    End Property

    'ID-String
    Public ReadOnly Property ID() As String
        Get
            ' Exposes the row key read-only. InternalExecuteActionPrint uses it in the error text
            ' when no report is configured.
            Return Me.Key
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The constructors only forward to the base class. The overloads differ in whether the row is
    ''' supplied as row data, as an identifier or not at all.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oID As clRowIdentifier)
        MyBase.New(DataBlock, oID)
    End Sub

#Region "Eigenschaften"

    'Prozessschritt zu welchem die Aktion gehört
    <FieldID("A26A1")>
    Public Property ProcessStepID() As String

    'Aktionstyp
    Public Property ActionType() As enActionType
    ''' <summary>
    ''' The member names are written in lower case because ActionTypeName lowercases the stored text
    ''' before parsing it. Only lower-case names can therefore be matched.
    ''' </summary>
    Public Enum enActionType
        immediate
        timeout
        button
        script
        report
        undefined
    End Enum

    ''' <summary>
    ''' Persisted text form of ActionType. Setting it falls back to "undefined" when the value is
    ''' Nothing, then lowercases it: "Button" becomes enActionType.button. Text that names no member
    ''' makes Enum.Parse throw an ArgumentException.
    ''' </summary>
    <FieldID("A2800")>
    Public Property ActionTypeName() As String
        Get
            Return System.Enum.GetName(GetType(enActionType), ActionType)
        End Get
        Set(ByVal value As String)
            ActionType = CType(System.Enum.Parse(GetType(enActionType), MakeText(Coalesce(value, "undefined")).ToLower()), enActionType)
        End Set
    End Property

    'Wert - Bei Button: Button, Bei Report: Auswahl direkt, sign, both
    <FieldID("A2801")>
    Public Property Value() As String

    'Zustandsübergangs-Zielschritt
    <FieldID("A2802")>
    Public Property TargetProcessStepID() As String

    'Recipient-Klasse bei Verknüpfungen, bei Berichte oder Script?
    Public Property RecipientClass() As enRecipientClass
    ''' <summary>
    ''' The brackets escape VB keywords only. Enum.GetName returns the bare names, such as "return"
    ''' or "select", which is the form RecipientClassName stores.
    ''' </summary>
    Public Enum enRecipientClass
        [return]
        keep
        [fixed]
        [select]
        undefined
    End Enum

    ''' <summary>
    ''' Works like ActionTypeName: a Nothing value becomes "undefined" and the text is lowercased
    ''' before Enum.Parse, so "Fixed" maps to enRecipientClass.fixed.
    ''' </summary>
    <FieldID("A2803")>
    Public Property RecipientClassName() As String
        Get
            Return System.Enum.GetName(GetType(enRecipientClass), RecipientClass)
        End Get
        Set(ByVal value As String)
            RecipientClass = CType(System.Enum.Parse(GetType(enRecipientClass), MakeText(Coalesce(value, "undefined")).ToLower()), enRecipientClass)
        End Set
    End Property

    'Parameter wenn Report, Script etc.
    <FieldID("A2804")>
    Public Property Parameter() As String

    'Bedingung, welche vor dem Ausführen der Transition überprüft wird und darüber entscheidet, ob diese ausgelöst werden kann. Beispiel "RU1500 > 0"
    <FieldID("A2813")>
    Public Property Condition() As String

    'Designer-Infos
    <FieldID("A2805")>
    Public Property DesignerInfos() As String

    'Bearbeitbarkeit der Attribute 
    ' nur für immediate und timeout relevant, dort bestimmt sich darüber ob der Transition angeboten wird.
    '*     = Wildcard
    ';     = oder
    ',     = und
    '!     = not (Vorangestellt)
    '(..)  = Gruppierung
    '?     = optional
    <FieldID("A2806")>
    Public Property AllowedAttributes() As String


    'Hinzuzufügende Attribute
    <FieldID("A2807")>
    Public Property AddAttributes() As String

    'Zu entfernende Attribute 
    '*      = Wildcard
    ','     = Trennzeichen
    <FieldID("A2808")>
    Public Property DeleteAttributes() As String

    'Start eines anderen Prozesses nach dem Wechseln in diese Transition
    <FieldID("A2809")>
    Public Property StartProcessID() As String

    'Ziel-Attribute des mit in StartProcessID verknüpften Fremdprozesses
    '+a1      = Attribut hinzufügen
    '-a2      = Attribut entfernen
    ';        = Trennungszeichen, es sind mehrere Ausdrücke in den Attributen erlaubt
    <FieldID("A2810")>
    Public Property StartProcessAttributes() As String

    'Automatisch eine mit der Transition verbundene eEvent-Erinnerung einfügen
    <FieldID("A2811")>
    Public Property EventType() As String

    'Betreff der neuen Wiedervorlage
    <FieldID("A2812")>
    Public Property EventSubject() As String


    'Name (Beschreibung) des der Schrittes.  Beispiel "Mahnung mit Mahngebühr manuell freigeben"
    <FieldID("A2814")>
    Public Property Name() As String

    'Xform Parameter zum Debuggen
    <FieldID("A2815")>
    Public Property XFormParameter() As String

    'Sortierung für bestimmte Tabellen
    <FieldID("A2816")>
    Public Property Sort() As Integer?
#End Region

    Public Function CheckExternalConditions(oPst As clProcessState) As Boolean

        ' AndAlso short-circuits. The string-only attribute check runs first, the database query
        ' only if it passed, and the script last. A script's side effects, such as setting the
        ' state's Message, therefore happen only when both earlier checks succeeded.
        Return CheckAttribute(oPst) AndAlso CheckSQLCondition(oPst) AndAlso CheckScriptCondition(oPst)

    End Function

    Public Sub ExecuteActionScript(oTrans As clProcessTransition)
        ' The suffix is built from the process-action table entity and this row's key. It is added
        ' before any work and removed in Finally, even when Parameter is empty and the Sub exits
        ' early.
        Dim strSuffix As String = xtbl.PA.Table.Entity + ":" + Me.Key
        Try
            SessionInfo.User.AddUserActionSuffix(strSuffix)
            If String.IsNullOrEmpty(Parameter) Then
                Exit Sub
            End If

            ' ScriptManager resolves the script named in Parameter. The CType requires the
            ' instance to derive from BaseProcessAction.
            Dim oScript As BaseProcessAction = CType(ScriptManager.GetScriptInstance(Me.DataBlock, Parameter), BaseProcessAction)
            oScript.oProcessAction = Me
            ' The script receives both the step being left and the step being entered. The
            ' null-conditional operators hand over Nothing as the state when a step is missing,
            ' instead of throwing.
            oScript.oProcessStepOld = oTrans.CurrentStep
            oScript.oProcessStateOld = oTrans.CurrentStep?.State
            oScript.oProcessStep = oTrans.NextStep
            oScript.oProcessState = oTrans.NextStep?.State
            oScript.ProcessAction()
        Finally
            SessionInfo.User.RemoveUserActionSuffix(strSuffix)
        End Try
    End Sub

    Public ReadOnly Property ExternalCondition As Boolean
        Get
            ' Button, report and script actions count as externally triggered. Immediate, timeout
            ' and undefined actions return False.
            If IsOneOf(ActionType, enActionType.button, enActionType.report, enActionType.script) Then
                Return True
            ElseIf ActionType = enActionType.report AndAlso Not Parameter.Match("\bimmediate\b").Success Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ExecutesScript As Boolean
        Get
            ' Only script, immediate and timeout actions run Parameter as a script name. Report
            ' actions use Parameter for their report list, so they never count as script-executing
            ' even when Parameter is filled.
            If IsOneOf(ActionType, enActionType.script, enActionType.immediate, enActionType.timeout) AndAlso IsNotEmpty(Parameter) Then
                Return True
            End If
            Return False
        End Get
    End Property

#Region "Eigenschaften/Struktur"
    '*--------------------------------------------------------------------------------
    '* Eigenschaften
    '*--------------------------------------------------------------------------------

    Public Shared Function CheckAttribute(strAllowedAttributes As String, strAttributes As String) As Boolean

        ' An empty rule allows everything. Otherwise the tokens are ORed: the first match returns
        ' True. A plain token matches when that attribute is present; a token with a leading "!"
        ' matches when it is absent. Example: rule "a;!b" with attributes "c" gives True through
        ' "!b", while attributes "b" give False. Tokens are compared as literal, case-sensitive
        ' strings.
        If Not String.IsNullOrEmpty(strAllowedAttributes) Then
            Dim arrAttributes As New List(Of String)(AttributeSplit(strAttributes))
            For Each strAttribute As String In AttributeSplit(strAllowedAttributes)
                If strAttribute.StartsWith("!"c) Then
                    If Not arrAttributes.Contains(strAttribute.Substring(1)) Then
                        Return True
                    End If
                Else
                    If arrAttributes.Contains(strAttribute) Then
                        Return True
                    End If
                End If
            Next
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function AttributeSplit(ByVal strAttribute As String) As String()
        ' Comma and semicolon act as the same separator, and empty pieces are dropped: "a,,b;c"
        ' gives a, b and c. Whitespace is not trimmed, so "a, b" yields " b".
        Return MakeText(strAttribute).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function CheckAttribute(ByVal oPSt As clProcessState) As Boolean
        ' Checks this action's AllowedAttributes against the attribute string of the given process
        ' state.
        Return CheckAttribute(oPSt.Attributes)
    End Function

    Public Function CheckAttribute(ByVal strAttributes As String) As Boolean
        Return CheckAttribute(Me.AllowedAttributes, strAttributes)
    End Function

    Public Function CheckSQLCondition(ByVal oPSt As clProcessState) As Boolean

        ' Conditions that start with "web:" are not evaluated here and count as met, as does an
        ' empty condition.
        If IsNotEmpty(Me.Condition) AndAlso Not Me.Condition.StartsWith("web:") Then

            Dim oSQL As clSQLQueryNew
            Try

                'Hauptdatensatz lesen, da ggf. Feld vom Hauptdatensatz abgefragt wird
                oSQL = New clSQLQueryNew(enSqlFlags.None)
                ' Selects the target row by table, key and owner and adds the condition as an
                ' extra WHERE part. The condition passes only when exactly one row comes back, so
                ' it can test fields of that main record.
                oSQL.From.Table = TableMap(oPSt.TargetTableID)
                oSQL.Fields.Add(oSQL.From.Table.KeyField)
                oSQL.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
                oSQL.Where.AddSimplePart(oSQL.From.Table.KeyField, oPSt.TargetKey)
                oSQL.Where.AddSimplePart(oSQL.From.Table.OwnerField, oPSt.TargetOwner)

                ' The stored condition text is first converted by
                ' clProcess.MakeProcessActionCondition and then added as one complex WHERE part.
                Dim strCondition As String = clProcess.MakeProcessActionCondition(Me.DataBlock, Me.Condition)

                oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(strCondition))

                Return Me.DataBlock.GetDataEngine().GetDataTableFromQuery(oSQL, True, Nothing, -1).Rows.Count = 1
            Catch ex As DbException
                oSQL = New clSQLQueryNew(xtbl.PZ.Table, enSqlFlags.None)
                oSQL.From.AddTable(xtbl.ZU.Table, JOIN_TYPE.INNER_JOIN)
                oSQL.Fields.AddRange(xtbl.PZ.Table.Fields)
                oSQL.Where.AddSimplePart("A1000", Me.ProcessStepID)
                oSQL.Where.AddSimplePart("A1999", Me.Owner)
                Dim oProcess_ As clProcess = New clProcess(Me.DataBlock, oSQL.GetFirstRowData(DataBlock))
                If oProcess_.Processor = clProcess.enProcessor.Web Then
                    Return False
                Else
                    Throw
                End If
            End Try

        End If
        Return True
    End Function

    Public Function CheckScriptCondition(ByVal oPSt As clProcessState) As Boolean

        Dim strSuffix As String = xtbl.PA.Table.Entity + ":" + Me.Key
        If Me.ExecutesScript Then
            Try
                SessionInfo.User.AddUserActionSuffix(strSuffix)
                ' Reads field A0808 of the process record whose A0000 equals the step's process
                ' ID. If the bit with value 2 is set and the script name contains no "/", the
                ' check fails with a warning and no script is created.
                If (MakeInt(DataBlock.GetDomFirst("A0808", {New String() {"A0000", oPSt.GetStep().ProcessID}})) And 2) > 0 AndAlso IsNotEmpty(Me.Parameter) AndAlso Not Me.Parameter.Contains("/") Then
                    TraceWarn($"clProcessAction.CheckActionCondition failed. {oPSt.ID}/{Me.Parameter} on {oPSt.TargetKey}/{oPSt.TargetOwner}/{oPSt.TargetTableID}, Msg: Script {Me.Parameter} for webprocessing not found --> Result = false")
                    Return False
                End If
                ' Unlike ExecuteActionScript, a script that cannot be resolved raises a
                ' MimevelException here instead of failing later.
                Dim oScript As BaseProcessAction = CType(ScriptManager.GetScriptInstance(Me.DataBlock, Me.Parameter), BaseProcessAction)
                If oScript Is Nothing Then
                    Throw New MimevelException("clProcessAction.CheckScriptCondition error: Script could not be created (probably does not exists): " + Me.Parameter)
                End If
                oScript.oProcessAction = Me
                oScript.oProcessState = oPSt
                ' The result is preset to False, so a script that never assigns oConditionResult
                ' makes the condition fail. MakeBool converts whatever value the script leaves.
                oScript.oConditionResult = New clVariant(False)
                oScript.CheckActionCondition()

                Dim bResult As Boolean = MakeBool(oScript.oConditionResult.Value)

                ' The script's message is copied to the state whether the check passed or failed,
                ' so callers can show why.
                oPSt.Message = oScript.Message
                If bResult Then

                    TraceInfo($"clProcessAction.CheckActionCondition succeded. {oPSt.ID}/{Me.Parameter} on {oPSt.TargetKey}/{oPSt.TargetOwner}/{oPSt.TargetTableID}, Msg: {oScript.Message}")
                Else
                    TraceWarn($"clProcessAction.CheckActionCondition failed. {oPSt.ID}/{Me.Parameter} on {oPSt.TargetKey}/{oPSt.TargetOwner}/{oPSt.TargetTableID}, Msg: {oScript.Message}")
                End If

                Return bResult
            Finally
                SessionInfo.User.RemoveUserActionSuffix(strSuffix)
            End Try
        Else
            Return True
        End If
    End Function

    Public ReadOnly Property IsPrintImmediately() As Boolean
        Get
            ' Uses a word-boundary regex: "R1;immediate" matches, "immediately" does not. A
            ' Nothing Parameter is turned into text by MakeText first.
            Return MakeText(Me.Parameter).Match("\bimmediate\b").Success
        End Get
    End Property

    Public ReadOnly Property IsPrintSign() As Boolean
        Get
            Return MakeText(Me.Parameter).Match("\bsign\b").Success
        End Get
    End Property

    ''' <summary>
    ''' One entry per report, produced by ParseActionParameterPrint and consumed by
    ''' InternalExecuteActionPrint.
    ''' </summary>
    Public Class clPrintParameter
        Public Archive As Boolean = False
        Public ReportID As clRowIdentifier = Nothing
        Public Output As String = Nothing
        Public RecipientTableIdOrAlias As String = Nothing
    End Class

    ''' <summary>
    ''' Parameter holds comma-separated entries of the form "reportID;option;...". For example,
    ''' "R1;duplex;noarchive,immediate" with default output "Drucker: X" yields one entry R1 with
    ''' output "Drucker: X;duplex" and Archive False. Entries marked "aggregate" are returned only
    ''' when bAggregated is True; all other entries only when it is False.
    ''' </summary>
    Public Function ParseActionParameterPrint(strDefaultOutput As String, bDefaultArchive As Boolean, Optional bAggregated As Boolean = False) As List(Of clPrintParameter)

        Dim oList As New List(Of clPrintParameter)

        If String.IsNullOrEmpty(Me.Parameter) Then
            Return oList
        End If

        Dim reportens As String() = Me.Parameter.Split(","c)
        For Each reportenEntry As String In reportens
            Dim strPar() As String = reportenEntry.Split(";"c)
            Dim bAggregate As Boolean = False
            Dim oPar As New clPrintParameter
            ' An entry whose first token is immediate, sign or synchronous (case-insensitive) is a
            ' flag, not a report, and is skipped.
            If strPar(0).IsAnyOfCI({"immediate", "sign", "synchronous"}) Then
                Continue For
            End If
            oPar.Output = strDefaultOutput
            oPar.Archive = bDefaultArchive
            ' The report identifier always uses the report table's default owner; only the ID
            ' comes from Parameter.
            oPar.ReportID = New clRowIdentifier(strPar(0), xtbl.RE.Table.DefaultOwner(), xtbl.RE.Table)
            For iCount As Integer = 1 To strPar.Length - 1
                Dim strText As String = strPar(iCount).Trim
                If strText.EqualsCI("noarchive") Then
                    oPar.Archive = False
                ElseIf strText.EqualsCI("archive") Then
                    oPar.Archive = True
                ElseIf strText.EqualsCI("duplex") OrElse strText.EqualsCI("simplex") OrElse strText.StartsWithCI("tray") Then
                    ' Printer options are appended to the output string in the order written:
                    ' defaults "P" plus "duplex" and "tray2" give "P;duplex;tray2".
                    oPar.Output &= ";" & strText
                ElseIf strText.EqualsCI("color") OrElse strText.StartsWithCI("bw") Then
                    oPar.Output &= ";" & strText
                ElseIf strText.EqualsCI("aggregate") Then
                    bAggregate = True
                ElseIf strText.StartsWith(c_strRecipientTable & ":") Then
                    Dim strarrRecipientTable As String() = strText.Split(":")
                    If strarrRecipientTable.Length >= 1 Then
                        oPar.RecipientTableIdOrAlias = strarrRecipientTable(1)
                    End If
                ElseIf strPar(iCount).StartsWith("Drucker: ") OrElse strPar(iCount).StartsWith("Datei: ") Then
                    oPar.Output = strPar(iCount)

                Else
                    ' An unknown option only shows an error. Parsing continues and the entry is
                    ' still added.
                    ShowError(_TF("ParseActionParameterPrint has unexpected printer specification Me.Parameter={0}", Me.Parameter))
                End If
            Next iCount
            If bAggregate = bAggregated Then
                oList.Add(oPar)
            End If
        Next reportenEntry

        Return oList

    End Function

#End Region

#Region "Aktives Verhalten"
    '*--------------------------------------------------------------------------------
    '* Fortschreiten
    '*--------------------------------------------------------------------------------

    Public Function ExecuteActionPrint(oPS As clProcessState, strOutput As String, bArchive As Boolean, bOpenFiles As Boolean, strExportDir As String, bAllowDistributionLockOverride As Boolean, oParamCache As ReportParameterCache) As Boolean
        Dim strSuffix As String = xtbl.PA.Table.Entity + ":" + Me.Key
        Try
            SessionInfo.User.AddUserActionSuffix(strSuffix)

            ' An empty or whitespace-only result means every report printed. In console mode a
            ' failure returns False without asking; otherwise the user decides whether the
            ' transition proceeds.
            Dim strError As String = InternalExecuteActionPrint(oPS, strOutput, bArchive, bOpenFiles, strExportDir, bAllowDistributionLockOverride, oParamCache)

            If String.IsNullOrWhiteSpace(strError) Then
                Return True
            Else
                If ConsoleOnly Then
                    Return False
                End If

                Return AskContinueWithPrintError(oPS, strError, strOutput)
            End If
        Finally
            SessionInfo.User.RemoveUserActionSuffix(strSuffix)
        End Try

    End Function

    Private Function InternalExecuteActionPrint(oPS As clProcessState, strOutput As String, bArchive As Boolean, bOpenFiles As Boolean, strExportDir As String, bAllowDistributionLockOverride As Boolean, oParamCache As ReportParameterCache) As String
        If String.IsNullOrEmpty(Me.Parameter) Then
            Return "Für die Report-Action '" & ID & "' wurde kein Bericht angegeben !"
        End If

        Dim listErrorMessages As New List(Of String)
        Dim iErrorsFound As Integer = 0
        Dim iCount As Integer = 0
        Dim strError As String

        Dim oDbContext As clDataBlock
        ' While a transaction is running, printing uses a row clone of the data block. The Finally
        ' block disposes only that clone, never the block this row belongs to.
        If Me.DataBlock.DataEngine.TransactionRunning() Then
            oDbContext = Me.DataBlock.Clone("clProcessAction.InternalExecuteActionPrint", clDataBlock.enCloneFlags.Rows, True)
        Else
            oDbContext = Me.DataBlock
        End If
        Try
            ' Without a process state only "aggregate" entries are printed; with a state only the
            ' others are printed.
            For Each oPar As clProcessAction.clPrintParameter In ParseActionParameterPrint(strOutput, bArchive, oPS Is Nothing)
                Dim oPrintJob_ As clPrintJob = New clPrintJob(oDbContext, oPar.ReportID)
                Dim bWithBelegNo As Boolean = False    'Report mit Beleg-Nr. Versehen?

                ' The recipient is set only when a state exists. Otherwise the job has no
                ' recipient and the export file name has no key prefix.
                If Not oPS Is Nothing Then
                    oPrintJob_.Recipient = oPS.Target
                End If

                oPrintJob_.Output = oPar.Output
                oPrintJob_.ArchiveReport = oPar.Archive
                oPrintJob_.ShowFile = bOpenFiles
                oPrintJob_.WithBelegNo = bWithBelegNo
                oPrintJob_.FirstPages = 0
                ' Marks the job source as Wiedervorlage and passes the state ID, or Nothing when
                ' there is no state.
                oPrintJob_.ReportMassActionSource = New clPrintJobSource(enPrintJobSource.Wiedervorlage, If(oPS Is Nothing, Nothing, oPS.ID))
                oPrintJob_.AllowDistributionLockOverride = bAllowDistributionLockOverride

                ' This throws whenever "sign" appears anywhere in Parameter and at least one
                ' report entry exists, before anything is printed.
                If Me.IsPrintSign Then
                    Throw New ArgumentException($"Berichte können beim Druck nur im Portal signiert werden. Die Konfiguration des Prozessübergangs {Me.Key} ist falsch.")
                End If

                If Not String.IsNullOrEmpty(strExportDir) Then
                    Dim strRecipient As String = ""
                    If Not oPrintJob_.Recipient Is Nothing Then
                        strRecipient = oPrintJob_.Recipient.Key & "_"
                    End If
                    strRecipient &= oPrintJob_.ReportData.Name
                    ' Example: recipient key "K1" and report name "Offer" give
                    ' "<dir>/K1_Offer.dummy" after BeautifyName. Without a recipient the leading
                    ' "_" is trimmed away.
                    oPrintJob_.ExportFileName = strExportDir & System.IO.Path.DirectorySeparatorChar & BeautifyName(strRecipient.Trim("_"c), False) & ".dummy"
                End If

                ' Counts every attempted report; it is the "von" total in the error summary.
                iCount += 1

                'Für Multi-Empfänger Berichte die Target-Datensätze holen
                Dim strReportParameter As String = oPrintJob_.ReportData?.Parameter
                If IsNotEmpty(strReportParameter) AndAlso oPS IsNot Nothing Then
                    For Each oTgt As clRowIdentifier In oPS.AdditionalTargets
                        ' An additional target is registered through SetUniqueID only if it lies
                        ' in a different table than the main target, is a valid, non-empty
                        ' identifier, and the report's parameter text mentions its table ID.
                        If oTgt.TableID <> oPS.TargetTableID AndAlso IsValidIdentifier(oTgt) AndAlso Not oTgt.IsEmpty AndAlso strReportParameter.Contains(oTgt.TableID) Then
                            Me.DataBlock.SetUniqueID(oTgt)
                        End If
                    Next
                End If

                'Bericht starten
                strError = oPrintJob_.LoadAndRunReport(Nothing, False, oParamCache)

                If Not String.IsNullOrEmpty(strError) Then
                    mdTracer.Trace("Fehler beim Drucken" & vbNewLine & strError, "", "")
                    listErrorMessages.Add(strError & " bei Bericht " & oPar.ReportID.FullID)
                    ' A load error is always listed but counted only when the report data is not
                    ' empty. If only such uncounted errors occur, iErrorsFound stays 0 and the
                    ' listed messages are not returned.
                    If Not oPrintJob_.ReportData.DataEmpty(Nothing) Then
                        'Report-Datensatz überhaupt möglich
                        iErrorsFound += 1
                    End If
                Else
                    'Bericht drucken
                    strError = oPrintJob_.PrintReport(False)
                    If Not String.IsNullOrEmpty(strError) Then
                        mdTracer.Trace("Fehler beim Drucken" & vbNewLine & strError, "", "")
                        listErrorMessages.Add(strError & " bei Bericht " & oPar.ReportID.FullID)
                        iErrorsFound += 1
                    End If
                End If

                ' The report is disposed after each job, whether it failed to load, failed to
                ' print or succeeded.
                oPrintJob_.DisposeReport(False)
            Next
        Finally
            If oDbContext IsNot Me.DataBlock Then
                oDbContext.Dispose()
            End If
        End Try
        ' Builds a summary such as "1 von 3 Berichten ...", followed by one line per listed error.
        If iErrorsFound > 0 Then
            Return $"{iErrorsFound} von {iCount} Berichten konnten aufgrund von Fehlern nicht gedruckt werden" & vbNewLine & String.Join(vbNewLine, listErrorMessages)
        Else
            Return Nothing
        End If
    End Function

    Private Function AskContinueWithPrintError(oPS As clProcessState, strError As String, strOutput As String) As Boolean
        ' Shows a warning dialog with two choices. A result of 1000 keeps the current state
        ' (False), 2000 continues to the next step (True), and any other result, such as closing
        ' the dialog, also keeps the state.
        Select Case ShowInfo(Nothing,
                             _T("Fehler beim Druck-Wiedervorlage-Schritt", Nothing),
                             strError,
                             strError,
                             strOutput & vbNewLine & "Aktion: " & Me.Identifier.FullID,
                             {_T("Auf aktuellem Zustand bleiben", Nothing),
                              _T("Fehler ignorieren und zu nächstem Wiedervorlage-Prozessschritt gehen", Nothing)},
                             TaskDialogIcon.Warning,
                             False,
                             -1,
                             -1)


            Case 1000       'Bleibe in aktuellem Zustand
                Return False

            Case 2000       'Ignorieren und mache weiter
                Return True

            Case Else
                Return False

        End Select
    End Function

    Public Sub StartForeignProcess(oTrans As clProcessTransition)

        ' Does nothing without a StartProcessID. Otherwise it starts that process for the current
        ' state's target, passing StartProcessAttributes, the state's sequence ID and the
        ' transition description. This requires oTrans.CurrentStep and its State to be set.
        If Not String.IsNullOrEmpty(Me.StartProcessID) Then
            Dim strSuffix As String = xtbl.PA.Table.Entity + ":" + Me.Key
            Try
                SessionInfo.User.AddUserActionSuffix(strSuffix)
                clProcess.StartProcess(Me.DataBlock, Me.StartProcessID, oTrans.CurrentStep.State.Target, Me.StartProcessAttributes, Nothing, oTrans.CurrentStep.State.SequenceID, oTrans.Description, Nothing, "")
            Finally
                SessionInfo.User.RemoveUserActionSuffix(strSuffix)
            End Try
        End If
    End Sub

    Public Event Completed(oNewProcessStep As clProcessStep)

#End Region

End Class
