' Represents one customer row of the KU table and hangs customer-related lookups off it. A
' customer is loaded through the SetCustomer overloads, which all end in FillObject on a clRowData
' and drop the cached address. Address then lazily builds a clAddress for the loaded customer, and
' the obsolete name and company accessors only forward to it. The property (Eigenschaft) methods
' branch on the UseCentralEvents setting: when it is on they delegate wholly to clProperty;
' otherwise they read or write old-model rows keyed by KundenNr and Owner, and the readers also
' fall back to or merge in clProperty results. The remaining members collect tax features,
' third-party rights, identification, care agreements and contracts for this customer.
Imports mimevel
Imports eAgentur.xtbl.KU
Imports eAgentur.mdGlobals

''' <summary>
''' List of Customers (xTbl: KU)
''' </summary>
''' <remarks>
''' Do NOT have a Name, Vorname, etc property. These HAVE to be the Address properties
''' </remarks>
Public Class clCustomer
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Table key for the customer table; CurrentCustomer passes the same "10" to DataBlock.GetRow.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "10"
        End Get
    End Property

    ''' <summary>
    ''' Parameterless constructor leaves all state to the base class defaults; no data block is
    ''' attached here.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Loads the customer by number under the table's default owner right after the base
    ''' constructor has attached the data block, which SetCustomer needs for its query.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strKundenNr As String)
        MyBase.New(oDataBlock)
        Call SetCustomer(strKundenNr)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        Call SetCustomer(oRI)
    End Sub

    ''' <summary>
    ''' Hands the row directly to the base constructor instead of SetCustomer; moAddress is still
    ''' Nothing at this point, so no stale address can exist.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' New customers get the table's default owner in the owner field.
    ''' </summary>
    Public Overrides Sub SetDefaults()
        Call SetField(xtbl.KU.Owner, Table.DefaultOwner)
    End Sub

    <FieldID("10000")>
    Public Property KundenNr As String

    <FieldID("106B0")>
    Public Property AddressID As String

    <Obsolete("NICHT MEHR BENUTZEN!! .Name2 ist jetzt .Address.FirmaZusatz")>
    <FieldID("10006")>
    Public Property CustomerName2 As String

#Region "Adresse"
    ''' <summary>
    ''' Each obsolete accessor reads through Address, so the first call also builds and caches the
    ''' clAddress object.
    ''' </summary>
    <Obsolete(".Address benutzen")>
    Public Function CustomerAnrede()
        Return Address.Anrede
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerTitel()
        Return Address.Titel
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerName()
        Return Address.Nachname
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerVorname()
        Return Address.Vorname
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerStrasse()
        Return Address.Strasse
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerPLZ()
        Return Address.PLZ
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerWohnort()
        Return Address.Wohnort
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerLand()
        Return Address.Land
    End Function
    <Obsolete(".Address benutzen")>
    Public Function CustomerGebDat()
        Return Address.GebDat
    End Function
#End Region
#Region "Firma"
    <Obsolete(".Address benutzen")>
    Public Function Firma() As String
        Return Address.Firma
    End Function
    <Obsolete(".Address benutzen")>
    Public Function FirmaZusatz() As String
        Return Address.FirmaZusatz
    End Function
    <Obsolete(".Address benutzen")>
    Public Function FirmaSitz() As String
        Return Address.FirmaSitz
    End Function
    <Obsolete(".Address benutzen")>
    Public Function FirmaGruendung() As String
        Return Address.FirmaGruendung
    End Function
    <Obsolete(".Address benutzen")>
    Public Function RegisterNr() As String
        Return Address.RegisterNr
    End Function
    <Obsolete(".Address benutzen")>
    Public Function Registergericht() As String
        Return Address.Registergericht
    End Function
#End Region

#Region "SELECTING ONE CUSTOMER"
    ''' <summary>
    ''' Fills the object with data about the current customer (according to the current account)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CurrentCustomer()
        ' Fetches the row for table "10" from the data block and routes it through the clRowData
        ' overload, so the address cache is reset as on any other load.
        Call SetCustomer(DataBlock.GetRow("10", False))
    End Sub

    ''' <summary>
    ''' Set object to customer with strMgnr
    ''' </summary>
    ''' <param name="strMgnr"></param>
    ''' <remarks></remarks>
    Public Sub SetCustomer(strMgnr As String)
        ' The number alone is not enough to identify a row; it is paired with the table's default
        ' owner, so customers under another owner cannot be reached through this overload.
        Call SetCustomer(New clRowIdentifier(strMgnr, Table.DefaultOwner, Table))
    End Sub

    ''' <summary>
    ''' Set Person to the Person given by the RowIdentifier
    ''' </summary>
    ''' <param name="oRI"></param>
    ''' <remarks></remarks>
    Public Sub SetCustomer(ByVal oRI As clRowIdentifier)
        ' Resolves the identifier to row data through the data block, then continues in the row
        ' overload.
        Call SetCustomer(DataBlock.QueryRow(oRI))
    End Sub

    ''' <summary>
    ''' Set Person to the Person given by the rowdata
    ''' </summary>
    ''' <param name="oRow"></param>
    ''' <remarks></remarks>
    Public Sub SetCustomer(oRow As clRowData)
        ' Clearing the cached address first is required: Address builds its clAddress from the
        ' current customer, and keeping the old object would show the previous customer's address
        ' after a reload.
        moAddress = Nothing
        Call FillObject(oRow)
    End Sub
#End Region
#Region "EIGENSCHAFTEN"

    ''' <summary>
    ''' Legt eine Eigenschaft an
    ''' </summary>
    ''' <param name="strProperty">Eigenschaften-Typ</param>
    ''' <param name="dVon">Gültig ab</param>
    ''' <param name="dBis">Gültig bis</param>
    Public Sub SetProperty(strProperty As String,
                           Optional dVon As Date = Nothing,
                           Optional dBis As Date = Nothing,
                           Optional ByVal oValue As Object = Nothing)
        ' Without a value, a property already present on the start or end date is not written
        ' again. With a value, this guard never returns early. A default Date (Nothing) for either
        ' argument is passed on unchanged to HasProperty, where it means no date filter.
        If (HasProperty(strProperty, dVon) OrElse HasProperty(strProperty, dBis)) AndAlso oValue Is Nothing Then
            Exit Sub
        End If

        ' Central model: all writing is left to clProperty, which is also the only path that
        ' accepts a value.
        If mdGlobals.Settings.DBProps.UseCentralEvents.Value = True Then
            Call clProperty.SetProperty(Me.DataBlock, Me.Identifier, strProperty, dVon, dBis, Nothing, oValue)
        Else
            ' The old model stores only the presence of a property, so a supplied value is
            ' rejected with an exception instead of being silently dropped.
            If oValue IsNot Nothing Then Throw New clArchiveManager.clUsedOldEventModelException("Beim alten Ereignismodell darf direkt kein Wert für eine Eigenschaft übergeben werden.")

            ' Builds a fresh EK row for adding; the auto counter key has to be assigned from the
            ' data block before Save so the new row has its key.
            Dim oRow As New clRowData(xtbl.EK.Table)
            oRow.Status = clRowData.enRowStatus.enPreparedForAdding
            Call oRow.SetAutoCounterKey(xtbl.EK.Table, Me.DataBlock)

            oRow.Owner = Me.Owner
            ' Links the row to this customer by KundenNr and stores the flag as True; HasProperty
            ' and the other readers filter on that same flag being True.
            Call oRow.SetFieldData("72610", Me.KundenNr, False)
            Call oRow.SetFieldData("72801", True, False)

            Call oRow.SetFieldData("72802", strProperty, False)
            ' A Date equal to Nothing is the default value, so an omitted start or end date leaves
            ' that field unset rather than writing the default date.
            If dVon <> Nothing Then Call oRow.SetFieldData("71002", dVon, False)
            If dBis <> Nothing Then Call oRow.SetFieldData("71003", dBis, False)

            Call oRow.Save(Me.DataBlock, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Prüft, ob der Kunde eine bestimmte Eigenschaft hatte oder hat 
    ''' </summary>
    ''' <param name="strProperty">Bestimmte Eigenschaft (Variable aus AppInfo, bevorzugt)</param>
    ''' <param name="dStichtag">Cutoff-Datum, falls missing, wird das aktuelle Datum verwendet</param>
    ''' <returns>True/False</returns>
    ''' <remarks>
    ''' Eigenschaften sind z.B. Mitarbeiter, Kunden, Verbindung, etc., ...
    ''' GUEK-Stichtag muss 'größergleich' GUEK-Von sein
    ''' und 'kleinergleich' GUEK-Bis sein
    '''
    ''' </remarks>
    Public Function HasProperty(strProperty As String, Optional dStichtag As Date = Nothing) As Boolean
        ' Central model: the answer comes only from clProperty.
        If mdGlobals.Settings.DBProps.UseCentralEvents.Value = True Then
            HasProperty = clProperty.HasProperty(Me.DataBlock, Me.Identifier, strProperty, dStichtag)
        Else
            ' Old model: the query selects rows for this customer number, this owner, the flag
            ' True and the given property type.
            Dim oQuery As New clSQLQuery(Me.DataBlock)
            Call oQuery.AddSimpleWhereClause("72610", Me.KundenNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72999", Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72801", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72802", strProperty, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            ' With a cutoff date, a row matches when the cutoff lies within its from/to range,
            ' with an empty bound counting as open. For example, from empty and to 2023-12-31
            ' matches a cutoff of 2023-06-01.
            If dStichtag <> Nothing Then
                Call oQuery.AddSimpleWhereClause("72002", dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                Call oQuery.AddSimpleWhereClause("72003", dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorGreaterorNull, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            End If
            Call oQuery.AddField("72904", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")


            ' Any non-Nothing result list counts as a hit. If the old rows have none, clProperty
            ' is still asked, so a property recorded in either store yields True.
            Return Me.DataBlock.DataEngine.GetListFromQuery(oQuery, True, False, Nothing, True, -1) IsNot Nothing _
                            OrElse _
                    clProperty.HasProperty(Me.DataBlock, Me.Identifier, strProperty, dStichtag)
        End If
    End Function


    ''' <summary>
    ''' Feststellen, ob eine bestimmte Eigenschaft und Personengruppe genau einen Wert hatte oder hat (0816 oder 01/4500-00, ...)
    ''' </summary>
    ''' <param name="strProperty"> Eigenschaftstyp  AType="80100", AKey="0801" </param>
    ''' <param name="dStichtag"> Bestimmter Stichtag </param>
    Public Function GetPropertyValue(strProperty As String, Optional dStichtag As Date = Nothing) As String
        ' Same branching as HasProperty: central model delegates entirely, old model builds the
        ' identical filter but reads field 72005 as a scalar.
        If mdGlobals.Settings.DBProps.UseCentralEvents.Value = True Then
            Return clProperty.GetPropertyValue(Me.DataBlock, Me.Identifier, strProperty, dStichtag)
        Else
            Dim oQuery As New clSQLQuery(Me.DataBlock)
            Call oQuery.AddSimpleWhereClause("72610", Me.KundenNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72999", Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72801", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72802", strProperty, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            If dStichtag <> Nothing Then
                Call oQuery.AddSimpleWhereClause("72002", dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                Call oQuery.AddSimpleWhereClause("72003", dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorGreaterorNull, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            End If
            Call oQuery.AddField("72005", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

            ' A Nothing or empty result from the old rows falls through to clProperty, so the old
            ' store wins only when it holds a non-empty value.
            Dim strClassicHit As String = CStr(Me.DataBlock.ExecLayer.ExecuteScalar(oQuery.SQL, Nothing, -1, True))
            If String.IsNullOrEmpty(strClassicHit) Then
                Return clProperty.GetPropertyValue(Me.DataBlock, Me.Identifier, strProperty, dStichtag)
            Else
                Return strClassicHit
            End If
        End If
    End Function

    ''' <summary>
    ''' Alle gültigen Eigenschaften des Kunden ausgeben
    ''' </summary>
    Public Function GetProperties() As String
        ' Central model returns clProperty's list as is; the old model builds a comma-separated
        ' list and merges it with the central one.
        If mdGlobals.Settings.DBProps.UseCentralEvents.Value = True Then
            Return clProperty.GetProperties(Me.DataBlock, Me.Identifier)
        Else
            Dim strProperty1 As String = ""
            Dim oQuery As New clSQLQuery(Me.DataBlock)
            Call oQuery.AddSimpleWhereClause("72610", Me.KundenNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72999", Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddSimpleWhereClause("72801", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
            Call oQuery.AddField("72802", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

            Dim vHits As Object(,) = Me.DataBlock.DataEngine.GetListFromQuery(oQuery, True, False, Nothing, True, -1)
            If vHits IsNot Nothing Then
                ' Runs over the first dimension of the result array and reads column 0, the
                ' property type field added to the query.
                For i As Integer = LBound(vHits) To UBound(vHits)
                    strProperty1 &= ", " & mdTypes.MakeText(vHits(i, 0))
                Next

                ' Strips the leading separator that the loop puts before every entry. For example,
                ' hits "A" and "B" give ", A, B", and cutting from position 3 leaves "A, B".
                strProperty1 = mdToolsPrivate.Mid(strProperty1, Len(", ") + 1, Integer.MaxValue)
            Else
                strProperty1 = ""
            End If

            Dim strProperty2 As String = clProperty.GetProperties(Me.DataBlock, Me.Identifier)

            ' Both lists non-empty are joined with ", ", so "A, B" and "C" become "A, B, C";
            ' otherwise whichever one is non-empty is returned, and the old-model list when both
            ' are empty.
            If Not strProperty1.IsEmpty AndAlso Not strProperty2.IsEmpty Then Return strProperty1 & ", " & strProperty2
            If String.IsNullOrEmpty(strProperty1) Then Return strProperty2
            Return strProperty1
        End If
    End Function
#End Region
    ''' <summary>
    ''' Cache behind Address; SetCustomer resets it to Nothing on every reload.
    ''' </summary>
    Private moAddress As clAddress = Nothing
    ''' <summary>
    ''' Get the address data of that customer.
    ''' </summary>
    ''' <value>
    ''' An object
    ''' </value>
    ''' <returns>
    ''' The address data of that customer
    ''' </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Address() As clAddress
        Get
            ' Created on first access from this customer and reused until the next SetCustomer.
            If moAddress Is Nothing Then moAddress = New clAddress(Me.DataBlock, Me)
            Return moAddress
        End Get
    End Property
    ''' <summary>
    ''' Returns the KiSt-Satz of this customer
    ''' </summary>
    ''' <param name="dStichtag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("KiStSaetze benutzen! Bei Familien und Erbengemeinschaft gibt es nicht nur den EINEN Satz.")>
    Public ReadOnly Property KiStSatz(Optional dStichtag As Date? = Nothing) As Double?
        Get
            ' With UseNewAddresses the tax features are looked up on the address's identifier,
            ' otherwise on the customer's own; a missing cutoff date becomes the current time.
            Dim riPerson As clRowIdentifier = If(mdGlobals.Settings.DBProps.UseNewAddresses.Value, Me.Address.Identifier, Me.Identifier)
            Return clSteuermerkmale.GetValue(Me.DataBlock, "KiSt", riPerson, If(dStichtag, Date.Now))
        End Get
    End Property

    ''' <summary>
    ''' Returns the KiStAVs of this customer.
    ''' </summary>
    ''' <param name="dStichtag">Stichtag zum Ermitteln der Steuermerkmale. (Jahr)</param>
    ''' <returns>Dictionary mit Personen als Key (RowIdentifiers) und KiStSaetzen (double) als Values.</returns>
    ''' <remarks>
    ''' Diese Funktion ermittelt die Personen hinter dem Kunden, falls es sich bei dem Kunden um einen Familien-Kunden oder Erbengemeinschaft handelt.
    ''' Es werden jeweils Personen-IDs zurückgegeben.
    ''' </remarks>
    Public ReadOnly Property KiStSaetze(Optional dStichtag As Date? = Nothing) As Dictionary(Of clRowIdentifier, clSteuerlicheBeteiligung)
        Get
            Dim oReturn As New Dictionary(Of clRowIdentifier, clSteuerlicheBeteiligung)

            ' Collects the persons behind the customer, more than one for families or communities
            ' of heirs, each with an optional share and a main-taxpayer flag.
            Dim listKiStAVPersonInfos As List(Of clKiStAMManager.clKiStAVPersonInfo) = clKiStAMManager.GetKiStAVsFromCustomer(DataBlock, Me)
            Dim dblSharesPercentageTotal As Double = 0
            For Each oKiStAVPersonInfo As clKiStAMManager.clKiStAVPersonInfo In listKiStAVPersonInfos
                With oKiStAVPersonInfo
                    ' A person with no KiSt entry at the cutoff still gets an entry, but with a
                    ' share of 0 and no tax features; only persons with an entry add to the
                    ' running share total.
                    Dim smKiSt As clSteuermerkmale = clSteuermerkmale.FindEntry(Me.DataBlock, "KiSt", .PersonRowIdentifier, If(dStichtag, Date.Now))
                    Dim stblg As clSteuerlicheBeteiligung = Nothing
                    If smKiSt IsNot Nothing Then
                        Dim decShares As Decimal? = .SharesPercentage
                        dblSharesPercentageTotal += CDbl(decShares.GetValueOrDefault(0D))
                        stblg = New clSteuerlicheBeteiligung With {.BeteiligungProzentAnteile = decShares, .Steuermerkmale = smKiSt, .IstHauptSteuerpflichtiger = oKiStAVPersonInfo.IsMainKiStAV}
                    Else
                        stblg = New clSteuerlicheBeteiligung With {.BeteiligungProzentAnteile = 0D, .Steuermerkmale = Nothing, .IstHauptSteuerpflichtiger = oKiStAVPersonInfo.IsMainKiStAV}
                    End If

                    ' Dictionary.Add throws on a duplicate key, so the manager must not return the
                    ' same person twice.
                    oReturn.Add(.PersonRowIdentifier, stblg)
                End With
            Next

            ' When no share was given, every entry, including those without tax features, gets an
            ' equal part. For example, three persons each get 100 / 3 = 33.33 percent. An empty
            ' result skips the loop, so there is no division by zero.
            If dblSharesPercentageTotal = 0 Then
                For Each stbl As clSteuerlicheBeteiligung In oReturn.Values
                    stbl.BeteiligungProzentAnteile = 100D / oReturn.Count
                Next
            End If

            Return oReturn
        End Get
    End Property

    ''' <summary>
    ''' Returns the different Shares on the customer with the thirdparty it belongs to.
    ''' </summary>
    ''' <param name="dDate">Date of the third party has the customer.</param>
    ''' <returns>Returns list of all third parties of the customer.</returns>
    ''' <remarks> 
    ''' Returns list of all third parties of the customer.
    ''' </remarks>
    Public Function GetThirdPartyRights(Optional ByVal dDate As Date = Nothing) As List(Of clThirdPartyRight)
        ' Delegates to clHolding with this customer's identifier; a default Date is passed through
        ' unchanged.
        Return clHolding.GetThirdPartyRights(DataBlock, Identifier, dDate)
    End Function

    ''' <summary>
    ''' Returns the current valid identification. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCurrentIdentification() As clIdentification
        ' OR logic makes a row match if it joins to either the customer row or its address row, so
        ' identifications stored on either one are found.
        Dim oSQL As New clSQLQueryNew(xtbl.LE.Table, enSqlFlags.None)
        oSQL.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
        oSQL.Where.AddJoinPart(Me.Row, xtbl.LE.Table)
        oSQL.Where.AddJoinPart(Me.Address.Row, xtbl.LE.Table)

        ' Only the first row after sorting on B3803 is used; no match returns Nothing.
        oSQL.Sort.Add("B3803", False)

        Dim oRD As clRowData = oSQL.GetFirstRowData(Me.DataBlock)
        If oRD Is Nothing Then
            Return Nothing
        Else
            Return New clIdentification(Me.DataBlock, oRD)
        End If
    End Function

    ''' <summary>
    ''' Returns all care agreements for this client.
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="riCustomer"></param>
    ''' <param name="dStichtag"></param>
    ''' <returns></returns>
    Public Shared Function GetCareAgreements(ByVal oDataBlock As clDataBlock, ByVal riCustomer As clRowIdentifier, Optional ByVal dStichtag As Date? = Nothing) As List(Of clCareAgreement)
        ' The cutoff defaults to now. The two range bounds compare against its date part only,
        ' while 5D803 compares against the full value including the time of day.
        If dStichtag Is Nothing Then dStichtag = Date.Now
        Dim oSQL As New clSQLQueryNew(xtbl.SC.Table, enSqlFlags.None)
        oSQL.Where.AddSimplePart("5D610", riCustomer.Key)
        ' The owner filter uses the global UID setting, not the customer's owner or the
        ' identifier's owner.
        oSQL.Where.AddSimplePart("5D999", mdGlobals.Settings.UID)
        ' A 5D802 value that is False or empty qualifies; range bounds that are empty count as
        ' open.
        oSQL.Where.AddSimplePart("5D802", False, mdPublicEnums.enClause_Operator.Clause_EqualOrNull)
        oSQL.Where.AddSimplePart("5D800", dStichtag.Value.Date, mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull)
        oSQL.Where.AddSimplePart("5D801", dStichtag.Value.Date, mdPublicEnums.enClause_Operator.Clause_EqualorGreaterorNull)
        oSQL.Where.AddSimplePart("5D803", dStichtag, mdPublicEnums.enClause_Operator.Clause_EqualorLess)
        Return oSQL.GetRows(Of clCareAgreement)(oDataBlock, Function(db, rd) New clCareAgreement(db, rd))
    End Function

    ''' <summary>
    ''' Gibt alle vorhandenen Verträge eines Kunden zurück.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetContracts(ByVal oDataBlock As clDataBlock, strOwner As String) As List(Of clContract)
        ' Filters on this customer's number but uses the data block and owner passed in, not this
        ' object's, and sorts on 20903 with the True flag.
        Dim mySql As New clSQLQueryNew(enSqlFlags.None)

        mySql.From.Table = xtbl.VT.Table
        mySql.Where.AddSimplePart("20610", Me.KundenNr)
        mySql.Where.AddSimplePart("20999", strOwner)
        mySql.Sort.Add("20903", True)
        Return mySql.GetRows(Of clContract)(oDataBlock, Function(db, rd) New clContract(db, rd))
    End Function

End Class
