' Holds one commission row of table 30 and the helpers that reduce a list of such rows to those
' valid on a date. clProvision fills its fields from a table-30 row through SetProv, or from a
' SollProv calculation. It writes them back through GetRow and Save, and reads payments recorded
' in table 34 through PayedValue and PayedValueInTerm. PayedValue keeps a per-object cache that
' SetProv clears. clProvShaper builds commission lists with GetProvList. ReduceToValidDate then
' removes entries outside their validity window or repeated for the same Betreuer, and removes
' with them every entry that hangs below a removed one through lIDParent/lIDSource.
Imports mimevel.common

Public Class clProvision
    Inherits clManagedClass

    Public lID As String
    Public Owner As String
    Private mPayValue As Double
    Public ProduktName As String
    Public Tarif As String
    Public lID31 As String
    Public lID36 As String
    Public lIDPrevious As String
    Public VertragsNr As String
    Public BetreuerNr As String
    Public ZahlFirma As String
    Public OldProv As Boolean = False        ' to be able to filter out from sollprov, we need a flag here
    Public FixProv As Boolean ' used in Plausichecks only
    Public KarriereStufe As Integer
    Public BetreuerStatus As Integer
    Public ValidFrom As Date
    Private _ValidUntil As Date
    Public Property ValidUntil As Date
        Get
            Return _ValidUntil
        End Get
        Set(value As Date)
            _ValidUntil = value
        End Set
    End Property
    Public CalcValue As Double
    Public CalcUnit As String
    Public StornoValue As Double
    Public StornoUnit As String
    Public ProvType As String
    Public PayUnit As String
    Public Reihenfolge As Integer
    Public Go As Boolean
    ''' <summary>
    ''' Every assignment, including the one in SetProv and in Clone, is rounded to the configured
    ''' number of commission decimal places, so the stored value may differ slightly from the value
    ''' assigned.
    ''' </summary>
    Public Property PayValue As Double
        Get
            PayValue = mPayValue
        End Get
        Set(ByVal vX As Double)
            mPayValue = mdTools.RoundKfm(vX, Settings.DBProps.ProvisionDecimalPlaces.Value)
        End Set
    End Property
    Private mLastPayDate As Double
    ''' <summary>
    ''' Cache of payment sums keyed by transaction, by type and by "transaction+type"; Nothing means
    ''' not loaded yet. mPayedValueFull holds the total over all keys.
    ''' </summary>
    Private mPayedValue As clSCollection
    Private mPayedValueFull As Double
    Public VAT As Boolean = False
    Public OK As Boolean


    Public DownlineBetreuer As Collection = New Collection

    Public lIDSource As String
    Public lIDParent As String
    Public lID38 As String
    Public lIDTable As String
    Public StrukturBetreuerNr As String
    Public AbwBetreuerNr As String

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        Call Initialize()
    End Sub

    ''' <summary>
    ''' Builds the object and loads it from the row in one step, equivalent to New followed by
    ''' SetProv.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock)
        Call Initialize()
        Call SetProv(oRow)
    End Sub

    ''' <summary>
    ''' Only rows of table 30 are read; for any other table the fields keep their previous values.
    ''' The payment cache is still cleared, so the next PayedValue call queries again.
    ''' </summary>
    Public Sub SetProv(oRow As clRowData, Optional ByVal strID As String = "", Optional Level As Integer = 0)

        mLastPayDate = -1
        mPayedValue = Nothing
        mPayedValueFull = 0

        Select Case oRow.Table.TableID
            Case "30"
                lID = oRow.Key
                Owner = oRow.Owner
                lID31 = oRow.FieldData(FieldMap("30631"), Nothing).Text
                lID36 = oRow.FieldData(FieldMap("30636"), Nothing).Text
                lID38 = ""
                lIDSource = ""
                lIDPrevious = oRow.FieldData(FieldMap("30630"), Nothing).Text
                VertragsNr = oRow.FieldData(FieldMap("30620"), Nothing).Text
                BetreuerNr = oRow.FieldData(FieldMap("30650"), Nothing).Text
                CalcValue = oRow.FieldData(FieldMap("30003"), Nothing).ValueDouble
                CalcUnit = oRow.FieldData(FieldMap("30005"), Nothing).Text
                ProvType = oRow.FieldData(FieldMap("30633"), Nothing).Text
                PayValue = oRow.FieldData(FieldMap("30007"), Nothing).ValueDouble
                PayUnit = oRow.FieldData(FieldMap("30008"), Nothing).Text
                StornoValue = oRow.FieldData(FieldMap("30012"), Nothing).ValueDouble
                StornoUnit = oRow.FieldData(FieldMap("30013"), Nothing).Text
                Go = oRow.FieldData(FieldMap("30009"), Nothing).ValueBoolean
                OK = False
                Reihenfolge = oRow.FieldData(FieldMap("30010"), Nothing).ValueInteger
                ZahlFirma = oRow.FieldData(FieldMap("30623"), Nothing).Text
                VAT = oRow.FieldData(FieldMap("30808"), Nothing).ValueBoolean
                ProduktName = oRow.FieldData(FieldMap("30720"), Nothing).Text
                Tarif = "" ' dzt. nicht in Provisionen abgespeichert
                ' ValidFrom becomes the default Date and ValidUntil the far end date, so a row
                ' loaded from table 30 passes every date test in clProvShaper.ReduceToValidDate.
                ValidFrom = Nothing
                ValidUntil = EndDate
                StrukturBetreuerNr = ""

        End Select

    End Sub

    ''' <summary>
    ''' Unlike PayedValue, this queries on every call and ignores the cache. It sums field 34800
    ''' over the table-34 rows of this commission whose date 34003 lies inside the term, both ends
    ''' included.
    ''' </summary>
    Public Function PayedValueInTerm(Optional ByVal vType As Integer = -1, Optional ByVal oTerm As clCalcTerms = Nothing) As Double

        Dim oSQL = New clSQLQuery(DataBlock)

        ' With no term given, the current calculation term is used.
        If oTerm Is Nothing Then oTerm = CurrentCalcTerm

        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        oSQL.AddSimpleWhereClause("34630", lID)
        oSQL.AddSimpleWhereClause("34999", Owner)
        oSQL.AddSimpleWhereClause("34003", CType(oTerm.FirstDate, Object), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorGreater)
        oSQL.AddSimpleWhereClause("34003", CType(oTerm.LastDate, Object), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorLess)
        ' -1 means any type; any other value also filters on field 34009.
        If vType <> -1 Then oSQL.AddSimpleWhereClause("34009", CType(vType, Object))
        oSQL.AddField("34800", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum)

        PayedValueInTerm = Me.DataBlock.DataEngine.GetDblFromQuery(oSQL, False, Nothing)

    End Function

    ''' <summary>
    ''' The first call loads all payment sums grouped by transaction and type. Later calls read only
    ''' the cache until SetProv clears it.
    ''' </summary>
    ''' <summary>
    ''' Cache key of a transaction and type pair: "T1" and "1" give "T1+1".
    ''' </summary>
    Private Shared Function Arr2Key(ParamArray arrParts() As String) As String
        Return String.Join("+", arrParts)
    End Function

    ''' <summary>
    ''' Example: rows (T1, type 1, 10) and (T1, type 2, 5) give a total of 15 and keys "T1+1"=10,
    ''' "T1+2"=5, "T1"=15, "1"=10, "2"=5. PayedValue() returns 15, PayedValue(2) returns 5,
    ''' PayedValue(-1,"T1") returns 15 and PayedValue(1,"T1") returns 10.
    ''' </summary>
    Public Function PayedValue(Optional ByVal vType As Integer = -1, Optional ByVal vAccordingTransaction As Object = Nothing) As Double

        Dim sKey As String
        Dim dblValue As Double
        Dim strType As String
        Dim strAccordingTransaction As String

        If mPayedValue Is Nothing Then
            Dim oSQL = New clSQLQuery(DataBlock)
            Dim aData As Object(,)

            mPayedValueFull = 0
            mPayedValue = New clSCollection

            oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
            oSQL.AddSimpleWhereClause("34630", lID)
            oSQL.AddSimpleWhereClause("34999", Owner)
            oSQL.AddField("34800", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum)
            oSQL.AddField("34660", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
            oSQL.AddField("34009", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
            aData = Me.DataBlock.GetDataEngine.GetListFromQuery(oSQL)
            If Not IsNothing(aData) Then
                ' Each grouped row adds its sum to up to four accumulators. Empty transaction or
                ' type texts are left out of the single-part keys but still count in the combined
                ' key and the total.
                For i As Integer = LBound(aData, 1) To UBound(aData, 1)

                    dblValue = MakeDouble(aData(i, 0), Nothing)
                    strAccordingTransaction = MakeText(aData(i, 1))
                    strType = MakeText(aData(i, 2))

                    sKey = Arr2Key(strAccordingTransaction, strType)

                    ' Wert für Transaktion UND Typ
                    mPayedValueFull += dblValue
                    mPayedValue(sKey) = MakeDouble(mPayedValue.ItemSecure(sKey, 0), Nothing) + dblValue
                    ' Wert für Transaktion insgesamt
                    If strAccordingTransaction <> "" Then mPayedValue(strAccordingTransaction) = MakeDouble(mPayedValue.ItemSecure(strAccordingTransaction, 0), Nothing) + dblValue
                    ' Wert für Typ insgesamt
                    If strType <> "" Then mPayedValue(strType) = MakeDouble(mPayedValue.ItemSecure(strType, 0), Nothing) + dblValue

                Next
            End If
            aData = Nothing
        End If

        If vType = -1 AndAlso IsNothing(vAccordingTransaction) Then
            ' insgesamt gezahlt 

            PayedValue = mPayedValueFull

        Else

            If vType = -1 Then
                ' für einen Typ welcher Art auch immer

                sKey = MakeText(vAccordingTransaction)

            ElseIf IsNothing(vAccordingTransaction) Then

                ' für eine Transaktion welcher Art auch immer
                sKey = MakeText(vType)

            Else
                ' für einen Industrietyp und eine Transaktion
                sKey = Arr2Key(MakeText(vAccordingTransaction), MakeText(vType))

            End If

            ' A combination never paid has no key and yields 0 instead of an error.
            PayedValue = MakeDouble(mPayedValue.ItemSecure(sKey, 0), Nothing)

        End If

    End Function

    ''' <summary>
    ''' Deletion is allowed only while no table-34 row refers to this commission's key and owner.
    ''' </summary>
    Public Function AllowDelete() As Boolean

        Dim oSQL = New clSQLQuery(DataBlock)

        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        oSQL.AddSimpleWhereClause("34630", lID)
        oSQL.AddSimpleWhereClause("34999", Owner)

        oSQL.AddField("34000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount)

        AllowDelete = (Me.DataBlock.DataEngine.GetIntFromQuery(oSQL, False, Nothing) = 0)

    End Function

    ''' <summary>
    ''' Looks for a table-30 row with the same type, paying company, Betreuer, contract and product,
    ''' regardless of its key. The result is a row identifier, or Nothing when the query yields no
    ''' rows.
    ''' </summary>
    Public Function CheckForExistingProv() As clRowIdentifier

        Dim aInfo As Object(,)
        Dim strOut As String

        Dim oSQL As clSQLQuery = New clSQLQuery(DataBlock)
        Dim tmap = xtbl.PV.Table
        oSQL.AddField(tmap.KeyField)
        oSQL.AddField(tmap.OwnerField)

        oSQL.AddSimpleWhereClause("30633", ProvType)
        oSQL.AddSimpleWhereClause("30623", ZahlFirma)
        oSQL.AddSimpleWhereClause("30650", BetreuerNr)
        oSQL.AddSimpleWhereClause("30620", VertragsNr)
        oSQL.AddSimpleWhereClause("30720", ProduktName)

        aInfo = Me.DataBlock.GetDataEngine.GetListFromQuery(oSQL)
        If Not IsNothing(aInfo) Then

            ' Several matches are only traced; the first row returned by the query is used anyway.
            If aInfo.GetLength(0) > 1 Then
                strOut = "Fehler: es wurden mehrere Provision für VertragsNr: " & VertragsNr & ", BetreuerNr: " & BetreuerNr & ", Zahlfirma: " & ZahlFirma & ", ProvType: " & ProvType & " gefunden !!"
                Trace(strOut)
            End If

            Return New clRowIdentifier(MakeText(aInfo(0, 0)), MakeText(aInfo(0, 1)), tmap)

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Builds a ready row from the public fields. An empty Owner is replaced by the table's default
    ''' owner, which also changes this object's Owner.
    ''' </summary>
    Public Function GetRow() As clRowData

        Dim tmap = xtbl.PV.Table
        Dim row As clRowData = New clRowData(tmap)

        If String.IsNullOrEmpty(Owner) Then
            Owner = xtbl.PV.Table.DefaultOwner()
        End If

        row.Key = lID
        row.Owner = Me.Owner
        row.Status = clRowData.enRowStatus.enReady

        row.SetFieldData(FieldMap("30620"), VertragsNr)
        row.SetFieldData(FieldMap("30650"), BetreuerNr)
        row.SetFieldData(FieldMap("30003"), CalcValue)
        row.SetFieldData(FieldMap("30005"), CalcUnit)
        row.SetFieldData(FieldMap("30633"), ProvType)
        row.SetFieldData(FieldMap("30007"), PayValue)
        row.SetFieldData(FieldMap("30008"), PayUnit)
        row.SetFieldData(FieldMap("30009"), Go)
        row.SetFieldData(FieldMap("30010"), Reihenfolge)
        row.SetFieldData(FieldMap("30623"), ZahlFirma)
        row.SetFieldData(FieldMap("30012"), StornoValue)
        row.SetFieldData(FieldMap("30013"), StornoUnit)
        row.SetFieldData(FieldMap("30631"), lID31)
        row.SetFieldData(FieldMap("30636"), lID36)
        row.SetFieldData(FieldMap("30808"), VAT)
        row.SetFieldData(FieldMap("30720"), ProduktName)
        row.SetFieldData(FieldMap("30630"), lIDPrevious)

        ' Additional fields are written after the standard ones, so an entry for the same field ID
        ' overrides the value set above.
        If moAdditionalFields IsNot Nothing Then
            For Each kvPair In moAdditionalFields
                row.SetFieldData(FieldMap(kvPair.Key), kvPair.Value)
            Next
        End If

        Return row

    End Function

    ''' <summary>
    ''' With the default of True, the current lID is discarded and a matching existing row is
    ''' reused, so saving never adds a second row with the same five key fields. Otherwise a
    ''' non-empty lID updates that row. Errors are shown, not rethrown, and lID is returned either
    ''' way.
    ''' </summary>
    Public Function Save(Optional bCheckAndReUseSimilar As Boolean = True) As String
        Try
            Dim TMap = xtbl.PV.Table
            Dim Row = GetRow()

            If bCheckAndReUseSimilar Then
                lID = ""
                Dim xRowId = CheckForExistingProv()
                If xRowId IsNot Nothing Then
                    lID = xRowId.Key
                    Owner = xRowId.Owner
                End If
            End If

            ' A new key is drawn from the counter of the table's key field before the row is
            ' added.
            If String.IsNullOrEmpty(lID) Then
                ' add new row
                lID = DataBlock.GetDataEngine.CounterValue(DataBlock, TMap.KeyField)
                Row.Key = lID
                Row.Status = clRowData.enRowStatus.enPreparedForAdding

                clDataEngine.AddNewData(DataBlock, Row)

            Else
                ' update data
                Row.Key = lID
                Row.Status = clRowData.enRowStatus.enReady

                clDataEngine.UpdateData(DataBlock, Row)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try

        Return lID
    End Function

    Private moAdditionalFields As Dictionary(Of String, Object) = Nothing
    ''' <summary>
    ''' Default indexer: prov("30xxx") = value stages a table-30 field for GetRow.
    ''' </summary>
    Default Public Property AdditionalFields(strFieldID As String) As Object
        Get
            ' If no value was staged, or the dictionary was never created, the lookup fails and
            ' the value is read from the database through GetField instead.
            Try
                Return moAdditionalFields(strFieldID)
            Catch ex As Exception
                Return GetField(strFieldID)
            End Try
        End Get
        Set(value As Object)
            If moAdditionalFields Is Nothing Then moAdditionalFields = New Dictionary(Of String, Object)
            ' The field must exist in FieldMap and belong to table 30, since GetRow writes it into
            ' a table-30 row.
            If (Not FieldMap.ContainsKey(strFieldID)) Then Throw New Exceptions.MimevelException("FieldID not found")
            If FieldMap(strFieldID).Table.TableID <> "30" Then Throw New Exceptions.MimevelException("FieldID needs to be from Table 30")
            moAdditionalFields(strFieldID) = value
        End Set
    End Property

    Private Sub Initialize()
        lID = ""
        Owner = ""
        ValidFrom = Nothing
    End Sub

    Private Sub Class_Terminate_Renamed()

        DownlineBetreuer = Nothing
        mPayedValue = Nothing

    End Sub

    Public Function Clone() As clProvision

        Return Clone(DataBlock)

    End Function

    ''' <summary>
    ''' Copies the listed fields into a new object on the given data block. DownlineBetreuer is
    ''' assigned by reference, so both objects share one collection. Fields not listed, such as
    ''' lIDPrevious and the staged additional fields, start at their defaults, and the payment cache
    ''' starts empty.
    ''' </summary>
    Public Function Clone(ByVal oDataBlock As clDataBlock) As clProvision

        Clone = New clProvision(oDataBlock)
        With Clone
            .BetreuerNr = BetreuerNr
            .CalcUnit = CalcUnit
            .CalcValue = CalcValue
            .DownlineBetreuer = DownlineBetreuer
            .Go = Go
            .lID = lID
            .Owner = Owner
            .lIDSource = lIDSource
            .lIDParent = lIDParent
            .OK = OK
            .PayUnit = PayUnit
            .PayValue = PayValue
            .ProduktName = ProduktName
            .ProvType = ProvType
            .Reihenfolge = Reihenfolge
            .StornoUnit = StornoUnit
            .StornoValue = StornoValue
            .StrukturBetreuerNr = StrukturBetreuerNr
            .Tarif = Tarif
            .ValidFrom = ValidFrom
            .ValidUntil = ValidUntil
            .VertragsNr = VertragsNr
            .ZahlFirma = ZahlFirma
            .lID31 = lID31
            .lID36 = lID36
            .lID38 = lID38
            .lIDTable = lIDTable
            .VAT = VAT
            .KarriereStufe = KarriereStufe
            .BetreuerStatus = BetreuerStatus
        End With

    End Function

    ''' <summary>
    ''' Reads one field of this commission's table-30 row by key and owner; on error the exception
    ''' is shown and Nothing is returned.
    ''' </summary>
    Public Function GetField(strFieldID As String) As Object

        Try
            Dim sqlQ = New clSQLQuery(DataBlock)
            sqlQ.AddSimpleWhereClause("30000", lID)
            sqlQ.AddSimpleWhereClause("30999", Owner)
            sqlQ.AddField(strFieldID)
            Return DataBlock.GetDataEngine.GetValueFromQuery(sqlQ)
        Catch ex As Exception
            ShowError(ex)
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Used by SetProv as the open end of the validity window.
    ''' </summary>
    Private Const Enddate As Date = #12/31/2100#
End Class

''' <summary>
''' Groups the list operations on commission collections for one data block. The runner passed in is
''' stored but not used by the code below.
''' </summary>
Public Class clProvShaper
    Inherits clManagedClass

    Private moProvRunner As mdProvision.clProvMassActionRunner

    Public Sub New(oDataBlock As clDataBlock, oProvRunner As mdProvision.clProvMassActionRunner)
        MyBase.New(oDataBlock)
        moProvRunner = oProvRunner
    End Sub

    ''' <summary>
    ''' Accepts either a clMyProvCollection or any object exposing GetBaseCollection, which is
    ''' called late-bound to reach the underlying collection.
    ''' </summary>
    Public Sub ReduceToValidDate(oCL As Object, dDate As Object)
        If TypeOf oCL Is clMyProvCollection Then

            Call ReduceToValidDate_Worker(oCL, dDate)

        Else

            Call ReduceToValidDate_Worker(CallByName(oCL, "GetBaseCollection", vbMethod), dDate)

        End If
    End Sub

    Public Function GetProvList(oContract As clContract, strBeNr As String, strProvType As String, dDate As Date) As clMyProvCollection
        Return GetProvList(DataBlock, oContract, strBeNr, strProvType, dDate)
    End Function

    ''' <summary>
    ''' Builds the planned commissions for the contract's owner, product and tariff, shapes them for
    ''' the date and fills them. Only the first result group goes into the list. If the type is
    ''' absent or nothing is produced, an empty collection is returned.
    ''' </summary>
    Public Shared Function GetProvList(oDataBlock As clDataBlock, oContract As clContract, strBeNr As String, strProvType As String, dDate As Date) As clMyProvCollection

        Dim oSollProv = mdProvision.clSollProv.GetNewSollProv(oDataBlock, oContract.BeOwner, strBeNr, oContract.ProduktName, oContract.Tarif, strProvType)
        Dim oCL = New clMyProvCollection(oDataBlock)

        If oSollProv.ContainsKey(strProvType) Then

            oSollProv(strProvType).ProvShape(dDate)
            Dim result = oSollProv(strProvType).FillSollProv(oDataBlock)
            If result.Count > 0 Then
                oCL.AddRange(result(0))
            End If

        End If

        Return oCL
    End Function

    ''' <summary>
    ''' Walks the list in order and keeps an entry only if it is valid on the date and its Betreuer
    ''' differs from the previously kept one. Each removed entry takes its descendants with it.
    ''' Example: entries A, A, B with all valid: the first A is kept, the second A and its children
    ''' are removed, and B is then checked at the same index.
    ''' </summary>
    Private Sub ReduceToValidDate_Worker(oCL As clMyProvCollection, oDate As Object)

        Try
            Dim strLastBe As String = ""
            Dim strID As String
            Dim oProv As clProvision
            Dim i As Integer
            Dim dDate As Date

            i = oCL.myLBound
            dDate = MakeDate(oDate)
            Do While i <= oCL.myUBound

                oProv = oCL(i)

                ' strLastBe is kept, so a run of further entries for the same Betreuer is removed
                ' one by one without advancing i.
                If strLastBe = oProv.BetreuerNr Then
                    ' wenn ein Betreuer auftritt, nach welchem es bereits einen Betreuer mit direkter Provision gibt, dann raus
                    strID = oProv.lIDSource
                    oCL.Remove(i)
                    Call DeleteAllChilds(oCL, strID)
                ElseIf oProv.ValidFrom > dDate OrElse dDate > oProv.ValidUntil Then
                    ' raus
                    strID = oProv.lIDSource
                    oCL.Remove(i)
                    Call DeleteAllChilds(oCL, strID)
                    ' The scan restarts from the beginning with no previous Betreuer, since
                    ' removing descendants can change which entries are adjacent.
                    i = oCL.myLBound
                    strLastBe = ""
                Else
                    ' Only a kept entry moves the index forward and becomes the comparison
                    ' Betreuer.
                    i += 1
                    strLastBe = oProv.BetreuerNr
                End If

            Loop

        Catch x As Exception
            ShowError(x)
        End Try

    End Sub

    ''' <summary>
    ''' Removes every entry whose lIDParent equals strID and recurses on each removed entry's
    ''' lIDSource, so whole subtrees go. i stays put after a removal so that the entry now at that
    ''' index is checked.
    ''' </summary>
    Private Sub DeleteAllChilds(oCL As clMyProvCollection, strID As String)

        Dim oProv As clProvision
        Dim i As Integer
        Dim strID2 As String

        i = oCL.myLBound
        Do While i <= oCL.myUBound

            oProv = oCL(i)

            If strID = oProv.lIDParent Then
                ' raus
                strID2 = oProv.lIDSource
                oCL.Remove(i)
                Call DeleteAllChilds(oCL, strID2)
            Else
                i += 1
            End If

        Loop

    End Sub

End Class
