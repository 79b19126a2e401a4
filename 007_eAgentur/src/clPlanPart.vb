' Represents one plan position row (table ID "P1") or timeseries item row (other table IDs such as
' "I2"), mapping columns to properties through field-ID attributes on top of the base row object.
' Formula, source type, source code, script and script name are resolved per reason: a
' reason-specific child part, loaded lazily from the database into a dictionary keyed by reason,
' takes precedence over this part's own value. Saving assigns an account number before delegating
' to the base save. Shared helpers hand out account numbers and sort values, validate formula
' scripts and parse monthly distribution strings.
Option Strict On

Imports Microsoft.Extensions.Logging
Imports mdScriptEngine
Imports mimevel.common.Exceptions


Public Class clPlanPart
    Inherits clRowObjectsBase
    Implements mdColumnStyle.ICheckableRow

    ''' <summary>
    ''' Set by code in the same assembly; when present, its Intervalls.Reasons drive
    ''' HasFormulaDisplayValue, HasSourceDisplayValue and DisplaySources, and InitSort falls back to
    ''' its Key and Owner.
    ''' </summary>
    Friend Calculator As clPlanSim
    Public CalcRank As Integer = 0
    ''' <summary>
    ''' Defaults to "P1" and is overwritten only by the constructors, so a part built with the
    ''' parameterless constructor is treated as a plan position; the TableID getter reads the row's
    ''' table only when this is empty.
    ''' </summary>
    Private mstrTableID As String = "P1"

    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            ' Fills an empty ID from the attached row's table on first read; with neither a stored
            ' ID nor a row, the getter throws rather than returning an empty ID.
            If String.IsNullOrEmpty(mstrTableID) AndAlso Row IsNot Nothing Then
                mstrTableID = Row.Table.TableID
            End If
            If String.IsNullOrEmpty(mstrTableID) Then
                Throw New MimevelException("clPlan Error")
            End If
            Return mstrTableID
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(oTable As mdFieldmap.TableMap.Entry)
        mstrTableID = oTable.TableID
    End Sub

    ''' <summary>
    ''' Takes the table ID from the row itself, replacing the "P1" default, so parts loaded from
    ''' timeseries item rows report their own table and follow the non-"P1" branches below.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
        mstrTableID = oRow.TableID
    End Sub

    Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
    ''' <summary>
    ''' ID eines Postens. Muss auch als Key gespeichert sein.
    ''' </summary>
    <FieldIDsSetOnly("P1000", "I2000")>
    Public Property ID As String
        Get
            ' ID has no storage of its own: it reads and writes Key, so changing ID also changes
            ' mScriptName.
            Return Key
        End Get
        Set
            Key = Value
        End Set
    End Property

    ''' <summary>
    ''' Bezeichnung eines (Haupt-)Posten.
    ''' </summary>
    <FieldIDs("P1800", "I2800")>
    Public Property Name As String

    ''' <summary>
    ''' Name des Unterpostens.
    ''' </summary>
    <FieldIDs("P1827", "I2808")>
    Public Property AdditionalName As String

    ''' <summary>
    ''' Enthält die PartID des Eltern-Posten, wenn es sich um einen Unterposten
    ''' </summary>
    <FieldIDs("P16P1", "I26I2")>
    Public Property ParentPartID As String

    ''' <summary>
    ''' AcctNo des Planposten.
    ''' </summary>
    <FieldIDs("P1802", "I2813")>
    Public Property CurrAcct As Integer?
    ''' <summary>
    ''' Sagt aus, ob der Posten outgesourced ist.
    ''' </summary>
    <FieldID("P1809")>
    Public Property External As Boolean
    <FieldIDs("P1818", "I2805")>
    Public Property Inventory As Boolean
    ''' <summary>
    ''' Enthält die ursprüngliche Formel, die vom Benutzer eingegeben wird.
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1803", "I2802")>
    Public Property mFormula As String
    ''' <summary>
    ''' Returns the formula of the reason part when one exists for strReason; a Nothing or unknown
    ''' reason falls back to this part's own mFormula. A non-Nothing reason loads the reason sources
    ''' from the database on first use.
    ''' </summary>
    Public Function Formula(strReason As String) As String
        If GetPlanForReason(strReason) IsNot Nothing Then
            Return GetPlanForReason(strReason).mFormula
        Else
            Return mFormula
        End If
    End Function

    ''' <summary>
    ''' When a reason part exists, the formula is written to that in-memory child object and this
    ''' part's mFormula stays unchanged; nothing is saved by this method.
    ''' </summary>
    Public Sub SetFormula(strFormula As String, Optional strReason As String = Nothing)
        If GetPlanForReason(strReason) IsNot Nothing Then
            GetPlanForReason(strReason).mFormula = strFormula
        Else
            mFormula = strFormula
        End If
    End Sub
    ''' <summary>
    ''' Benutzerkommentar im Posten
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1804", "I2801")>
    Public Property Comment As String

    ''' <summary>
    ''' Enthält die für die Darstellung des Postens verwendeten Definitionen.
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1807", "I2803")>
    Public Property Style As String

    ''' <summary>
    ''' Enthält die im Posten verwendete Währung
    ''' </summary>
    <FieldIDs("P1808", "I2804")>
    Public Property Currency As String

    ''' <summary>
    ''' Posten Owner
    ''' </summary>
    <FieldIDs("P1999", "I2999")>
    Public Shadows Property Owner As String
    ''' <summary>
    ''' Enthält das optional vorgegebene Sortierkriterium.
    ''' </summary>
    <FieldID("P1810")>
    Public Property Sort As String
    <FieldID("P1811"), mdColumnStyle.NoColumn>
    Public Property Param1 As Decimal?
    <FieldID("P1812"), mdColumnStyle.NoColumn>
    Public Property Param2 As Decimal?
    <FieldID("P1813"), mdColumnStyle.NoColumn>
    Public Property Param3 As Decimal?
    <FieldID("P1814"), mdColumnStyle.NoColumn>
    Public Property BuBaSector As String

    <FieldID("P1815"), mdColumnStyle.NoColumn>
    Public Property Maturity As String

    <FieldID("P1816"), mdColumnStyle.NoColumn>
    Public Property MinSecured As Boolean

    ''' <summary>
    ''' Posten betrifft ein verbundenes Unternehmen
    ''' </summary>
    <FieldID("P1817"), mdColumnStyle.NoColumn>
    Public Property AffiliatedCompany As Boolean

    ''' <summary>
    ''' Country of the Part
    ''' </summary>
    <FieldID("P1608")>
    Public Property Country As String

    <FieldID("P16P5")>
    Public Property Type As String

    <FieldID("I2811")>
    Public Property CategoryType As Integer?

    ''' <summary>
    ''' Zugeordnete ITHAS-Objekte
    ''' </summary>
    <FieldID("P16P7"), mdColumnStyle.NoColumn>
    Public Property AssetID As String

    ''' <summary>
    ''' Enthält die Planart (Referenz, Berechnung, Prognose, Kommentar)
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1819", "I2806")>
    Public Property mSourceType As String
    ''' <summary>
    ''' Same lookup as Formula: the reason part's mSourceType wins, otherwise this part's own value
    ''' is returned.
    ''' </summary>
    Public Function SourceType(strReason As String) As String

        If GetPlanForReason(strReason) IsNot Nothing Then
            Return GetPlanForReason(strReason).mSourceType
        Else
            Return mSourceType
        End If
    End Function
    ''' <summary>
    ''' Enthält die ZusundIds für eine Referenz
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1820", "I2807")>
    Public Property mSourceCode As String

    Public Function SourceCode(strReason As String) As String
        If GetPlanForReason(strReason) IsNot Nothing Then
            Return GetPlanForReason(strReason).mSourceCode
        Else
            Return mSourceCode
        End If
    End Function
    ''' <summary>
    ''' Enthält das Format und die Nachkommastellen für die Ausgabe (0, 0.00, 0.0000 usw)
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1828", "I2809")>
    Public Property Precision As Integer?

    ''' <summary>
    ''' Verteilung: z. B.: "linear15" oder "20;20;20;20;20".
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldIDs("P1829", "I2810")>
    Public Property Distribution As String

    <mdColumnStyle.NoColumn>
    Public Property StartYear As Integer = Today.Year
    <mdColumnStyle.NoColumn>
    Public Property StopYear As Integer = Today.Year
    ''' <summary>
    ''' Enthält den letzen Tag mit Daten eingeben sind 
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Public Property CurrDataUntil As Date

    <mdColumnStyle.NoColumn>
    Public Property realScript As clMultiSingleLineScript

    ''' <summary>
    ''' Script and SetScript use the same reason lookup, so each reason part can hold its own
    ''' compiled script object while sharing this part as the entry point.
    ''' </summary>
    Public Function Script(strReason As String) As clMultiSingleLineScript
        If GetPlanForReason(strReason) IsNot Nothing Then
            Return GetPlanForReason(strReason).realScript
        Else
            Return realScript
        End If
    End Function

    Public Sub SetScript(oScript As clMultiSingleLineScript, Optional strReason As String = Nothing)
        If GetPlanForReason(strReason) IsNot Nothing Then
            GetPlanForReason(strReason).realScript = oScript
        Else
            realScript = oScript
        End If
    End Sub

    <mdColumnStyle.NoColumn>
    Private ReadOnly Property mScriptName As String
        Get
            ' Built from Key with an underscore prefix, so Key "X12345678" gives "_X12345678";
            ' because ScriptName returns the reason part's own name, each reason's code gets a
            ' distinct name when several are added to one script.
            Return "_" & MakeText(Key).Trim
        End Get
    End Property
    Public Function ScriptName(strReason As String) As String
        If GetPlanForReason(strReason) IsNot Nothing Then
            Return GetPlanForReason(strReason).mScriptName
        Else
            Return mScriptName
        End If
    End Function

    <mdColumnStyle.NoColumn>
    Public Property ScriptFields As List(Of String)

    <mdColumnStyle.NoColumn>
    Public Property Limits As List(Of clThreshold) = New List(Of clThreshold)

    <mdColumnStyle.NoColumn>
    ReadOnly Property DisplayName As String
        Get
            ' Adds three non-breaking spaces (character 160) per Level before Name, so Level 2
            ' gives six; Level 0 returns Name unchanged.
            Dim Indent As String = ""
            For i = 1 To Level
                Indent &= Chr(160) & Chr(160) & Chr(160)
            Next
            Return Indent & Name
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public Property Expanded As Boolean = True

    <mdColumnStyle.NoColumn>
    Public Property ShowTrendAndIcons As Boolean = True

    <mdColumnStyle.NoColumn>
    Public Property ShowLimitLight As Boolean = True

    <mdColumnStyle.NoColumn>
    Public Property Level As Integer = 0

    <mdColumnStyle.NoColumn>
    ReadOnly Property SubPart As Boolean
        Get
            ' A part counts as a sub-part as soon as ParentPartID holds any non-empty value.
            Return IsNotEmpty(ParentPartID)
        End Get
    End Property
    ReadOnly Property HasFormulaDisplayValue As Boolean
        Get
            ' With a calculator, true if any of its reasons resolves to a non-empty formula;
            ' OrElse skips HasFormula once a hit is found, though the loop still runs to the end.
            ' Without a calculator only this part's own mFormula counts.
            If Calculator IsNot Nothing Then
                Dim result As Boolean = False
                For Each strReason In Calculator.Intervalls.Reasons
                    result = result OrElse HasFormula(strReason)
                Next
                Return result
            Else
                Return IsNotEmpty(mFormula)
            End If
        End Get
    End Property
    Public Function HasFormula(strReason As String) As Boolean
        Return IsNotEmpty(Formula(strReason))
    End Function

    Public Function HasSource(strReason As String) As Boolean
        Return IsNotEmpty(SourceCode(strReason))
    End Function

    ReadOnly Property HasSourceDisplayValue As Boolean
        Get
            If Calculator IsNot Nothing Then
                Dim result As Boolean = False
                For Each strReason In Calculator.Intervalls.Reasons
                    result = result OrElse HasSource(strReason)
                Next
                Return result
            Else
                Return IsNotEmpty(mSourceCode)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Nothing means the reason sources have not been loaded; ReasonSources and HasReasonSources
    ''' then run QueryReasonSources. An empty dictionary means loaded with no reason parts.
    ''' </summary>
    Private colReasonSources As Dictionary(Of String, clPlanPart)
    ''' <summary>
    ''' Creates the dictionary if needed and keeps the first part given per reason; a duplicate
    ''' reason is ignored rather than replacing the stored part. Because the dictionary now exists,
    ''' QueryReasonSources will no longer run for this part and only added parts are used.
    ''' </summary>
    Public Sub AddReasonSource(strReason As String, Part As clPlanPart)
        If colReasonSources Is Nothing Then
            colReasonSources = New Dictionary(Of String, clPlanPart)
        End If
        If Not colReasonSources.ContainsKey(strReason) Then
            colReasonSources.Add(strReason, Part)
        End If

    End Sub

    ''' <summary>
    ''' Fills Sort only for non-"P1" parts whose Sort is empty. The condition passes if a calculator
    ''' exists or both arguments are non-empty; Sort is then read as field I1800 from the TU row
    ''' whose I16I0/I17I0 match the timeseries and whose I16I2/I17I2 match this part's Key and
    ''' Owner.
    ''' </summary>
    Public Sub InitSort(Optional strTimeseriesKey As String = Nothing, Optional strTimeseriesOwner As String = Nothing)
        If TableID <> "P1" AndAlso IsEmpty(Sort) Then
            If Calculator IsNot Nothing OrElse Not IsEmpty(strTimeseriesKey) AndAlso Not IsEmpty(strTimeseriesOwner) Then
                ' If Calculator is Nothing at this point, both arguments were non-empty, so these
                ' fallbacks only read the calculator when it exists.
                If IsEmpty(strTimeseriesKey) Then
                    strTimeseriesKey = Calculator.Key
                End If
                If IsEmpty(strTimeseriesOwner) Then
                    strTimeseriesOwner = Calculator.Owner
                End If
                Dim TU = New clSQLQueryNew(xTbl.TU.Table, enSqlFlags.None)
                TU.Fields.Add("I1800")
                TU.Where.AddSimplePart("I16I0", strTimeseriesKey)
                TU.Where.AddSimplePart("I17I0", strTimeseriesOwner)
                TU.Where.AddSimplePart("I16I2", Key)
                TU.Where.AddSimplePart("I17I2", Owner)
                Sort = DataBlock.DataEngine.GetStrFromQuery(TU)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Marks the reason sources as loaded without querying, leaving an empty dictionary unless
    ''' AddReasonSource fills it later.
    ''' </summary>
    Public Sub InitColReasonSource()
        If colReasonSources Is Nothing Then
            colReasonSources = New Dictionary(Of String, clPlanPart)
        End If
    End Sub
    <mdColumnStyle.NoColumn>
    ReadOnly Property DisplaySources As String
        Get
            ' With a calculator, shows the source types of the first two reasons joined by " | ",
            ' for example "Referenz | Berechnung"; further reasons are not shown, and Reasons(0)
            ' is read directly.
            Dim result As String = ""
            If Calculator IsNot Nothing Then
                result = SourceType(Calculator.Intervalls.Reasons(0))
                If Calculator.Intervalls.Reasons.Count > 1 Then result &= " | " & SourceType(Calculator.Intervalls.Reasons(1))
            Else
                Return mSourceType
            End If
            Return result
        End Get
    End Property
    <mdColumnStyle.NoColumn>
    ReadOnly Property HasReasonSources As Boolean
        Get
            If colReasonSources Is Nothing Then
                QueryReasonSources()
            End If
            Return colReasonSources.Count > 0
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    ReadOnly Property ReasonSources As Dictionary(Of String, clPlanPart)
        Get
            If colReasonSources Is Nothing Then
                QueryReasonSources()
            End If
            Return colReasonSources
        End Get
    End Property

    ''' <summary>
    ''' A Nothing reason returns before ReasonSources is touched, so calls without a reason never
    ''' query the database; any other reason loads the sources once and then looks them up by exact
    ''' key.
    ''' </summary>
    Private Function GetPlanForReason(strReason As String) As clPlanPart
        If strReason Is Nothing Then
            Return Nothing
        End If
        If ReasonSources.ContainsKey(strReason) Then
            Return ReasonSources(strReason)
        Else
            Return Nothing
        End If
    End Function

    Private Sub QueryReasonSources()

        ' The dictionary is created before querying, so later accesses do not query again, even
        ' when no rows are found.
        colReasonSources = New Dictionary(Of String, clPlanPart)
        If TableID = "P1" Then 'Itemplan

            ' For "P1" parts the sources are PP rows whose P16P1 is this ID, with the same owner
            ' and a non-empty reason field P1837, for which the correlated PN subquery counts zero
            ' rows with P26P1 equal to the row's P1000, i.e. children not linked into any plan
            ' through PN.
            Dim PF As New clSQLQueryNew(xTbl.PN.Table, enSqlFlags.None)
            PF.Fields.Add(New clSQLQueryNew.clGroupFunctionField("P2000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            PF.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap("P26P1").GetSQL & " = " & FieldMap("P1000").GetSQL))

            Dim sourcePart = New clSQLQueryNew(xTbl.PP.Table, enSqlFlags.None)
            sourcePart.Where.AddSimplePart("P16P1", ID)
            sourcePart.Where.AddSimplePart("P1999", Owner)
            sourcePart.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("P1837"))
            sourcePart.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(" & PF.GetSQL & ")", 0.ToString, mdPublicEnums.enClause_Operator.Clause_Equals))
            ' Each row becomes a clPlanPart keyed by its reason value; Dictionary.Add throws if
            ' two rows carry the same reason.
            sourcePart.GetRows(DataBlock).ForEach(Sub(T) colReasonSources.Add(T.FieldData("P1837").ValueString, New clPlanPart(DataBlock, T)))

        Else

            'Subquery to Check that no Dimentions Exist
            Dim TF As New clSQLQueryNew(xTbl.TU.Table, enSqlFlags.None)
            TF.Fields.Add(New clSQLQueryNew.clGroupFunctionField("I1000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            TF.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap("I16I2").GetSQL & " = " & FieldMap("I2000").GetSQL))
            TF.Where.AddSimplePart("I17I2", Owner)

            'Main Query 
            Dim sourcePart = New clSQLQueryNew(xTbl.TI.Table, enSqlFlags.None)
            ' Same pattern for timeseries items: TI rows whose I26I2 is this ID and whose owner
            ' matches, with a non-empty reason field I2812 and no TU row for this owner whose
            ' I16I2 equals the row's I2000.
            sourcePart.Where.AddSimplePart("I26I2", ID)
            sourcePart.Where.AddSimplePart("I2999", Owner)
            sourcePart.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("I2812"))
            sourcePart.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(" & TF.GetSQL & ")", 0.ToString, mdPublicEnums.enClause_Operator.Clause_Equals))

            sourcePart.GetRows(DataBlock).ForEach(Sub(T) colReasonSources.Add(T.FieldData("I2812").ValueString, New clPlanPart(DataBlock, T)))
        End If

    End Sub

    ''' <summary>
    ''' Only a part without CurrAcct gets a new number, starting from the configured plan-type
    ''' counter start and scoped by TableID and Owner. For "P1" parts the transaction type row with
    ''' that number and table ID "61" is filled with description "Ist " plus Name and saved only
    ''' while it is still prepared for adding; an existing row is left unchanged. The base save
    ''' follows and Key is returned.
    ''' </summary>
    Public Overrides Function Save(Optional strUserName As String = Nothing) As String
        If CurrAcct Is Nothing Then
            CurrAcct = GetNextAcctType(DataBlock, mdGlobals.Settings.DBProps.CounterStartPlanType.Value, TableID, Owner)
            If TableID = "P1" Then
                Dim fund As New clFondsTransactionType(DataBlock, New clRowIdentifier(CurrAcct.Value, Owner, "61"))
                If fund.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    fund.Description = "Ist " & Name
                    fund.External = False
                    fund.Save()
                End If
            End If
        End If
        MyBase.Save()
        Return Key
    End Function

    ''' <summary>
    ''' Shorthand for plan positions: table "P1" with no owner and no type.
    ''' </summary>
    Public Shared Function GetNextAcctType(datablock As clDataBlock, nStart As Integer) As Integer
        Return GetNextAcctType(datablock, nStart, "P1", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Takes the highest number already stored in the range nStart..nStart+nRange across two
    ''' tables, raises it to nStart and to the last number handed out for the same table/owner/type
    ''' key, and returns that plus one. Example: nStart 1000, highest stored 1004, cached 1006 gives
    ''' 1007, which is cached for the next call.
    ''' </summary>
    Public Shared Function GetNextAcctType(Datablock As clDataBlock, nStart As Integer, strTableID As String, Optional strOwner As String = Nothing, Optional nType As Integer? = Nothing) As Integer
        ' A static local, so it persists across all calls and instances; consecutive calls get
        ' increasing numbers even before any of them is saved. Entries are only ever raised, never
        ' removed.
        Static drRank As Dictionary(Of String, Integer)

        If drRank Is Nothing Then drRank = New Dictionary(Of String, Integer)
        Dim sql = New clSQLQueryNew(enSqlFlags.None)
        Dim sql2 = New clSQLQueryNew(enSqlFlags.None)
        ' Cache key such as "I2_OWN_3"; a missing owner or type leaves its segment empty, so a
        ' plain plan position call gives "P1__".
        Dim strRankFieldDef As String = strTableID & "_" & strOwner & "_" & If(nType Is Nothing, Nothing, nType)
        ' Ranges span 9999 numbers, or 99999 from 700000 upward, so a start of 700000 searches
        ' 700000..799999.
        Dim nRange = 9999
        If nStart >= 700000 Then
            nRange = 99999
        End If
        ' Plan positions search field 61000 in BT and P1802 (CurrAcct of plan parts) in PP, both
        ' descending; owner and type do not filter these queries, though they still form part of
        ' the cache key.
        If strTableID = "P1" Then
            sql.Fields.Add("61000")
            sql.From.Table = xTbl.BT.Table
            sql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("61000", False))
            sql.Where.AddSimplePart("61000", nStart, mdPublicEnums.enClause_Operator.Clause_EqualorGreater)
            sql.Where.AddSimplePart("61000", nStart + nRange, mdPublicEnums.enClause_Operator.Clause_EqualorLess)
            sql2.Fields.Add("P1802")
            sql2.From.Table = xTbl.PP.Table
            sql2.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("P1802", False))
            sql2.Where.AddSimplePart("P1802", nStart, mdPublicEnums.enClause_Operator.Clause_EqualorGreater)
            sql2.Where.AddSimplePart("P1802", nStart + nRange, mdPublicEnums.enClause_Operator.Clause_EqualorLess)
        Else
            ' Timeseries items search I3805 in TD and I2813 (CurrAcct of items) in TI, narrowed by
            ' owner and type when given.
            sql.Fields.Add("I3805")
            sql.From.Table = xTbl.TD.Table
            sql.MaxRecords = 1
            sql.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("I3805", nStart, nStart + nRange))
            If Not strOwner Is Nothing Then
                sql.Where.AddSimplePart("I3999", strOwner)
            End If
            If Not nType Is Nothing Then
                sql.Where.AddSimplePart("I3809", nType)
            End If
            sql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("I3805", False))

            sql2.Fields.Add("I2813")
            sql2.From.Table = xTbl.TI.Table
            sql2.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("I2813", nStart, nStart + nRange))
            If Not strOwner Is Nothing Then
                sql2.Where.AddSimplePart("I2999", strOwner)
            End If
            If Not nType Is Nothing Then
                sql2.Where.AddSimplePart("I2811", nType)
            End If
            sql2.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("I2813", False))
        End If

        sql.MaxRecords = 1
        sql2.MaxRecords = 1
        ' Including nStart in the Max keeps the result at or above the range start whatever the
        ' two queries return.
        Dim nValue = Max({nStart, MakeInt(Datablock.GetDataEngine.GetValueFromQuery(sql)), MakeInt(Datablock.GetDataEngine.GetValueFromQuery(sql2))})

        Dim nNextValue = Max({nStart, nValue})
        If drRank.ContainsKey(strRankFieldDef) Then
            nNextValue = Max({nNextValue, drRank(strRankFieldDef)})
        End If
        ' Adding one makes the result exceed every number seen, so an empty range hands out nStart
        ' + 1 first.
        nNextValue += 1
        drRank(strRankFieldDef) = nNextValue
        Return nNextValue
    End Function

    ''' <summary>
    ''' Hands out sort values in steps of 5 per plan and owner. The first call for a plan reads the
    ''' highest stored sort value in nStartSort..nStartSort+9999 and returns the larger of
    ''' nStartSort and that value plus 5; later calls for the same plan and owner add 5 without
    ''' querying. Example: stored maximum 10040 gives 10045, then 10050 and 10055.
    ''' </summary>
    Public Shared Function GetNextSortValue(DataBlock As clDataBlock, strTableID As String, strPlanID As String, Optional strPlanOwner As String = Nothing, Optional nStartSort As Integer = 10000) As Integer?
        ' These statics are shared by all callers, so alternating between two plans resets the
        ' cache and queries the database on every switch.
        Static nLastValue As Integer? = Nothing
        Static strLastPlanID As String = Nothing
        Static strLastPlanOwner As String = Nothing

        ' Visual Basic string comparison treats Nothing like an empty string, so Nothing and ""
        ' count as the same plan or owner here.
        If strLastPlanID <> strPlanID OrElse strLastPlanOwner <> strPlanOwner Then
            nLastValue = Nothing
            strLastPlanID = strPlanID
            strLastPlanOwner = strPlanOwner
        End If

        If nLastValue Is Nothing Then
            nLastValue = nStartSort
            Dim query = New clSQLQueryNew(enSqlFlags.None)
            Dim nRange As Integer = 9999

            ' Plan positions: PP joined with PN and PL, filtered by plan ID P0000, reading P1810
            ' descending.
            If strTableID = "P1" Then

                query.From.Table = xTbl.PP.Table
                query.Fields.Add("P1810")

                query.From.AddTable(xTbl.PN.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                query.From.AddTable(xTbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

                query.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("P1810", nStartSort, nStartSort + nRange))
                query.Where.AddSimplePart("P0000", strPlanID)
                query.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("P1810", False))
            Else
                query.From.Table = xTbl.TU.Table
                query.Fields.Add("I1800")
                query.From.AddTable(xTbl.TE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                query.From.AddTable(xTbl.TI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                query.Where.AddSimplePart("I16I0", strPlanID)
                ' Timeseries lookups filter by owner, so a missing owner throws instead of mixing
                ' several owners' sort values.
                If IsEmpty(strPlanOwner) Then Throw New MimevelException("GetNextSortValue darf bei Timeseries ohne Owner nicht aufgerufen werden.")
                query.Where.AddSimplePart("I17I0", strPlanOwner)
                query.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("I1800", nStartSort, nStartSort + nRange))
                query.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("I1800", False))
            End If
            query.MaxRecords = 1
            Dim DbValue = MakeInt(DataBlock.GetDataEngine.GetValueFromQuery(query.GetSQL))
            ' A stored maximum of 0 gives the larger of 10000 and 5, so the range start 10000 is
            ' returned.
            nLastValue = Max({nStartSort, DbValue + 5})
        Else
            nLastValue += 5
        End If
        Return nLastValue
    End Function

    ''' <summary>
    ''' Order matters: ScriptFields is reset, the script is attached to the reason part or to this
    ''' part, and only then is that reason's formula added under that reason's script name.
    ''' ScriptFields stays a property of this part even when a reason part holds the script.
    ''' </summary>
    Public Sub PrepareFormula(oScript As clMultiSingleLineScript, strReason As String)
        ScriptFields = New List(Of String)
        SetScript(oScript, strReason)
        PrepareScript(oScript, ScriptName(strReason), Formula(strReason), ScriptFields)
    End Sub

    ''' <summary>
    ''' Rewrites the formula through FixExpression with "FetchData", which collects the field
    ''' references into ScriptFields, and adds it as a code block taking Part and Point. Each
    ''' reference is then checked: "subsum" and "subsumme" in any case pass; a number-like token
    ''' must parse with a point as decimal separator and an optional sign, so "-1.5" passes while
    ''' "1,5" fails; anything else must be a 9-character part ID.
    ''' </summary>
    Private Shared Sub PrepareScript(ByRef oScript As clMultiSingleLineScript, strScriptName As String, strScript As String, ByRef ScriptFields As List(Of String))
        Dim expr = clReportEventHandler.FixExpression(strScript, "FetchData", ScriptFields)
        oScript.AddCode(strScriptName, expr, "Part as clPlanPartUI, Point as clPlanPoint")
        For Each strScriptField In ScriptFields
            Select Case strScriptField.ToLower
                Case "subsum", "subsumme"
                Case Else

                    If IsPossibleNumber(strScriptField) Then
                        If Not Decimal.TryParse(strScriptField,
                                    Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign,
                                    Globalization.CultureInfo.InvariantCulture, New Decimal) Then
                            Throw New MimevelException(_TF("Der Zahlenwert {0} ist keine gültige Zahl. Bitte benutzen Sie das internationale Format für Zahlen mit einem Punkt als Dezimalzeichen.", strScriptField))
                        End If
                    Else
                        If strScriptField.EndsWith(",-1") Then
                            ' Strips a trailing ",-1" (three characters), so "X12345678,-1"
                            ' becomes "X12345678" before the length check.
                            strScriptField = strScriptField.Substring(0, strScriptField.Length - 3)
                        End If
                        If strScriptField.Contains(",Reason:") Then
                            ' Cuts at ",Reason:", so "X12345678,Reason:Plan" is checked as
                            ' "X12345678".
                            strScriptField = strScriptField.Substring(0, strScriptField.IndexOf(",Reason:"))
                        End If
                        If strScriptField.Length <> 9 Then
                            Throw New MimevelException(_TF("Der Posten {0} ist keine gültige ID. Bitte geben Sie eine gültige ID im Format A12345678 an.", strScriptField))
                        End If
                    End If
            End Select

        Next
    End Sub

    Public Shared Sub CheckFormula(DataBlock As clDataBlock, strScript As String, Optional strReason As String = Nothing)
        Dim oScript = New clMultiSingleLineScript
        ' Validation compiles under the fixed name "validation" with Option Strict off. Invalid
        ' field references throw MimevelException before compiling.
        oScript.OptionStrict = False
        ' A throwaway list receives the field references, since only their validity and the
        ' compile result matter here.
        PrepareScript(oScript, "validation", strScript, New List(Of String))
        oScript.Compile(DataBlock)
    End Sub

    ''' <summary>
    ''' Returns 12 monthly weights or Nothing and reports the outcome through oResult. An empty
    ''' string gives Nothing with enNotChecked; "linear&lt;n&gt;" gives 1200 plus month index times
    ''' n, so "linear15" yields 1200, 1215, ..., 1365; otherwise ';'-separated values are read, 4 or
    ''' 5 as quarters and 12 or 13 as months, the optional last one being the total. Numbers use
    ''' German format, so "12,5" means twelve and a half.
    ''' </summary>
    Public Shared Function ParseDistribution(strDistribution As String, oResult As clControlValidatorResult) As Decimal()
        ' The parameter is passed by value, so a replacement created here is visible only inside
        ' this function and the caller sees just the return value.
        If oResult Is Nothing Then oResult = New clControlValidatorResult()
        ' Upper bound 11 gives twelve elements, one per month, all starting at 0.
        Dim distribution(11) As Decimal
        If String.IsNullOrEmpty(strDistribution) Then
            oResult.Result = clControlValidatorResult.enValidationResult.enNotChecked
            oResult.Message = ""
            Return Nothing
        ElseIf strDistribution.StartsWithCI("linear") Then
            Try
                Dim dIncrement = Decimal.Parse(Coalesce(strDistribution.Substring(6), "0"), Globalization.CultureInfo.GetCultureInfo("de-de"))
                For i = 0 To 11
                    distribution(i) = 1200 + i * dIncrement
                Next

            Catch ex As Exception
                oResult.Result = clControlValidatorResult.enValidationResult.enError
                oResult.Message = _TF("Die lineare Reihe ""{0}"" kann nicht erzeugt werden.", strDistribution)
                Return Nothing
            End Try
        Else
            If Not strDistribution.Contains(";") Then
                oResult.Result = clControlValidatorResult.enValidationResult.enError
                oResult.Message = _T("Die eingegebenen Werte wurden nicht mit ';' getrennt. (z.B. 25;25;25;25)")
                Return Nothing
            End If
            Dim values = strDistribution.Split(";")
            If Not IsOneOf(values.Length, 4, 5, 12, 13) Then
                oResult.Result = clControlValidatorResult.enValidationResult.enError
                oResult.Message = _TF("Es wurde eine ungültige Anzahl von Werten ({0}) angegeben. (Gültig 4, 5, 12, 13)", values.Length)
                Return Nothing
            End If

            Dim dTotal As Decimal = 100

            Dim dSum As Decimal = 0
            ' With 4 or 5 values each quarter's value lands on its last month, indices 2, 5, 8 and
            ' 11; "25;25;25;25" yields 25 at those four indices and sums to 100.
            Dim blnQuater As Boolean = IsOneOf(values.Length, 4, 5)
            For i = 0 To 12
                Dim dValue As Decimal = 0
                Dim strValue = ""
                Try
                    ' The thirteenth pass reads the optional total from index 4 in quarter mode or
                    ' 12 in monthly mode, so "30;30;30;30;120" sets the total to 120; without it
                    ' the total stays 100.
                    If i = 12 Then
                        Dim nIndex = If(blnQuater, 4, 12)
                        If values.GetUpperBound(0) >= nIndex Then
                            strValue = values(nIndex)
                            dTotal = Decimal.Parse(strValue, Globalization.CultureInfo.GetCultureInfo("de-de"))
                        End If
                        Exit For
                    End If
                    If blnQuater Then
                        If IsOneOf(i + 1, 3, 6, 9, 12) Then
                            strValue = values((i + 1) \ 3 - 1)
                        End If
                    Else
                        strValue = values(i)
                    End If
                    dValue = Decimal.Parse(Coalesce(strValue, "0"), Globalization.CultureInfo.GetCultureInfo("de-de"))
                    distribution(i) = dValue
                    dSum += dValue
                Catch ex As Exception
                    oResult.Result = clControlValidatorResult.enValidationResult.enError
                    oResult.Message = _TF("Einer der Werte ist keine gültige Zahl ""{0}"".", strValue)
                    Return Nothing
                End Try
            Next

            ' The sum must equal the total exactly: "25;25;25;20" sums to 95 and fails against
            ' 100.
            If dSum <> dTotal Then
                oResult.Result = clControlValidatorResult.enValidationResult.enError
                oResult.Message = _TF("Die Summe der Werte ({0}) entspricht nicht der vorgegebenen Summe ({1}).", dSum, dTotal)
                Return Nothing
            End If
        End If
        oResult.Result = clControlValidatorResult.enValidationResult.enOK
        oResult.Message = ""
        Return distribution
    End Function
    ''' <summary>
    ''' Gives one weight per date: each date takes its month's weight, then the weights are divided
    ''' by their sum so they add up to 1. Example: a March and a June date with "25;25;25;25" get
    ''' 0.5 each. Without a valid distribution the whole weight of 1 goes to the last date; dates in
    ''' zero-weight months keep 0.
    ''' </summary>
    Public ReadOnly Property DistributionValues(dDates As Date()) As Decimal()
        Get
            Dim dResult(dDates.GetUpperBound(0)) As Decimal
            Dim distribution = ParseDistribution(Me.Distribution, Nothing)
            If distribution Is Nothing Then
                dResult(dResult.GetUpperBound(0)) = 1
            Else
                Dim dTotal As Decimal = 0
                For i = 0 To dDates.GetUpperBound(0)
                    Dim dValue = distribution(dDates(i).Month - 1)
                    dTotal += dValue
                    dResult(i) = dValue
                Next
                For i = 0 To dDates.GetUpperBound(0)
                    If dResult(i) <> 0 AndAlso dTotal <> 0 Then
                        dResult(i) /= dTotal
                    End If
                Next
            End If
            Return dResult
        End Get
    End Property


    ''' <summary>
    ''' Limits definieren, die als Grenzwerte für die Ampelfunktion dienen.
    ''' </summary>
    Public Sub AddLimit(oLimit As clThreshold)
        Limits.Add(oLimit)
    End Sub
    Public Sub AddLimits(oLimits As IEnumerable(Of clThreshold))
        Me.Limits.AddRange(oLimits)
    End Sub

    Public Function GetReferences(Datablock As clDataBlock, oError As clMassError(Of clPlanPart), Optional nMaxDepth As Integer = 10, Optional nRecursionLevel As Integer = 0, Optional oPreviousReference As List(Of clPlanPart) = Nothing) As List(Of clPlanPart)
        Dim drData As clRowData
        Dim oList = New List(Of clPlanPart)

        Dim sqlSub = New clSQLQueryNew(enSqlFlags.None)
        sqlSub.From.Table = xTbl.TE.Table
        sqlSub.From.AddTable(xTbl.TU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        sqlSub.From.AddTable(xTbl.TI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        sqlSub.Fields.AddRange({"I0000"})
        sqlSub.Where.AddSimplePart("I2000", ID)
        Dim cInner = New clSQLQueryNew.clConditionIn("I0000", sqlSub)

        Dim sql = New clSQLQueryNew(enSqlFlags.None)
        sql.From.Table = xTbl.TE.Table
        sql.From.AddTable(xTbl.TU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        sql.From.AddTable(xTbl.TI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        sql.Where.Parts.Add(cInner)
        For Each drData In sql.GetRowDataList(Datablock)
            If drData.FieldData("I2806").ValueString = "Referenz" Then
                ' Once a reference row is found, a list passed in by the caller replaces the local
                ' one, so recursive calls append to the caller's list.
                If oPreviousReference IsNot Nothing Then
                    oList = oPreviousReference
                End If
                ' A reference code without a comma cannot be split into owner and key, so it is
                ' skipped with a warning.
                If Not drData.FieldData("I2807").ValueString.Contains(",") Then
                    Trace(LogLevel.Warning, _TF("Der Posten {0} enthält eine fehlerhafte Referenz", drData.SerializeWithUnderscores))
                    Continue For
                End If
                ' The code is split on ", " and loses its first and last character, so "[OWN,
                ' X12345678]" becomes owner "OWN" and key "X12345678", looked up in this part's
                ' table.
                Dim referenceParts = drData.FieldData("I2807").ValueString.Split({", "}, StringSplitOptions.None)
                Dim drReference = Datablock.QueryRow(New clRowIdentifier(referenceParts(1).Substring(0, referenceParts(1).Length - 1), referenceParts(0).Substring(1), Table))
                Dim oReference = New clPlanPart(Datablock, drReference)
                ' nRecursionLevel is raised for every reference followed in this loop, so sibling
                ' references also use up the nMaxDepth budget.
                If nRecursionLevel < nMaxDepth Then
                    nRecursionLevel += 1
                    oList.AddRange(oReference.GetReferences(Datablock, oError, nMaxDepth, nRecursionLevel, oList))
                Else
                    ' At the limit the reference is not followed but reported through oError as a
                    ' possible loop or overlong chain.
                    oError.Info(_TF("Der Posten [{0}, {1}] ist Teil einer Endlosschleife bzw. einer zu langen Kette an referenzierten Posten. Es kann zu Fehlern bei der Berechnung kommen.", oReference.Owner, oReference.Key))
                End If
                ' The referenced part is added only once the counter is above zero, so with
                ' nMaxDepth 0 a top-level call returns an empty list.
                If nRecursionLevel > 0 Then
                    oList.Add(oReference)
                End If

            End If
        Next

        Return oList
    End Function

    ''' <summary>
    ''' Dispatches on the plan row's table: "I0" delegates to clTimeSeriesStructure; "P0" builds a
    ''' new PN row linking plan key (P26P0) to item key and owner (P26P1, P27P1), which is not saved
    ''' here. Missing inputs or any other table return Nothing, with bThrowErrors choosing between
    ''' ShowError and Trace.
    ''' </summary>
    Public Shared Function CreateRelation(Datablock As clDataBlock, rdPlan As clRowData, rdItem As clRowData, Optional bThrowErrors As Boolean = True) As clRowData
        If rdPlan Is Nothing OrElse rdItem Is Nothing OrElse IsEmpty(rdPlan.TableID) Then
            If bThrowErrors Then
                ShowError(_T("Plan, Posten oder Tabelle des Plans sind nicht angegeben"))
            Else
                Trace(_T("Plan, Posten oder Tabelle des Plans sind nicht angegeben"))
            End If
            Return Nothing
        End If
        Select Case rdPlan.TableID
            Case "I0"
                Return clTimeSeriesStructure.CreateRelation(Datablock, rdPlan, rdItem).Row
            Case "P0"
                Dim rdNew = clRowData.GetRowForAddNew(Datablock, xTbl.PN.Table)
                rdNew.SetFieldData("P26P0", rdPlan.Key)
                rdNew.SetFieldData("P26P1", rdItem.Key)
                rdNew.SetFieldData("P27P1", rdItem.Owner)
                Return rdNew
            Case Else
                If bThrowErrors Then
                    ShowError(_TF("Beziehung für Tabelle {0} kann nicht erstellt werden", rdPlan.Table.SQLTableName))
                Else
                    Trace(_TF("Beziehung für Tabelle {0} kann nicht erstellt werden", rdPlan.Table.SQLTableName))
                End If
                Return Nothing
        End Select


    End Function
    ''' <summary>
    ''' Returns one structure object per TU row whose I16I2/I17I2 match this part's ID and Owner.
    ''' </summary>
    Public Function GetTimeseriesStructureList() As List(Of clTimeSeriesStructure)

        Dim lstTimeSeriesStructures As New List(Of clTimeSeriesStructure)
        Dim stmt = New clSQLQueryNew(xTbl.TU.Table, enSqlFlags.None)
        stmt.Where.AddSimplePart("I16I2", ID, mdPublicEnums.enClause_Operator.Clause_Equals)
        stmt.Where.AddSimplePart("I17I2", Owner, mdPublicEnums.enClause_Operator.Clause_Equals)
        For Each drTU In stmt.GetRowDataList(DataBlock)
            lstTimeSeriesStructures.Add(New clTimeSeriesStructure(DataBlock, drTU))

        Next
        Return lstTimeSeriesStructures
    End Function

    ''' <summary>
    ''' "P1" parts read BD rows for this owner whose 60661 equals CurrAcct; "I2" parts read TD rows
    ''' whose I3805 equals CurrAcct. Only the transaction table's fields are returned, and any other
    ''' table gives Nothing.
    ''' </summary>
    Public Function GetTransactions() As List(Of clRowData)
        If TableID = "P1" Then
            Dim sql = New clSQLQueryNew(xTbl.PP.Table, enSqlFlags.None)
            sql.From.AddTable(xTbl.BD.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            sql.Where.AddSimplePart("60999", Owner)
            sql.Where.AddSimplePart("60661", CurrAcct)
            sql.Fields.AddRange(xTbl.BD.Table.Fields)
            Return sql.GetRowDataList(DataBlock)
        ElseIf TableID = "I2" Then
            Dim sql = New clSQLQueryNew(xTbl.TI.Table, enSqlFlags.None)
            sql.From.AddTable(xTbl.TD.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            sql.Where.AddSimplePart("I3999", Owner)
            sql.Where.AddSimplePart("I3805", CurrAcct)
            sql.Fields.AddRange(xTbl.TD.Table.Fields)
            Return sql.GetRowDataList(DataBlock)
        Else
            Return Nothing
        End If
    End Function
End Class
