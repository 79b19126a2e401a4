' Maps a customer record to and from an open-data exchange format, serialized as JSON or XML, with
' a nested person, events, properties, investment surveys and custom objects. On export, the
' overridden hooks SetObjects, SetSpecialFields and SetCustomObjects fill the person, the login
' values and the nested lists from database queries. On import, the person is imported first in
' the before-hook. The after-hook then creates the web login and imports each nested collection
' against the resolved customer or person identifier. Private lists back the array properties, so
' serialization and the hooks share the same state.
Imports eAgentur.Fields
Imports System.Xml.Serialization
Imports Newtonsoft.Json

'  ReSharper disable InconsistentNaming
<Serializable()>
<XmlType(TypeName:="customer")>
Public Class clOpenDataCustomer
    Inherits clOpenDataObject

    ''' <summary>
    ''' A parameterless constructor lets the XML and JSON serializers create an empty instance
    ''' before they assign its properties.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub


    ''' <summary>
    ''' ImportSubObjectsAfter passes the same "10" when it resolves the customer's own target
    ''' identifier.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "10"
        End Get
    End Property

    ''' <summary>
    ''' These backing lists stay Nothing until a setter or SetObjects creates them, so a getter
    ''' returns Nothing for a collection that was never filled.
    ''' </summary>
    Dim mColEvents As List(Of clOpenDataEvent)
    Dim mColProperties As List(Of clOpenDataProperty)
    Private mColInvestmentSurvey As List(Of clOpenDataInvestmentSurvey)
    Private mColCustomObjects As List(Of clOpenDataCustomObject)

    ''' <summary>
    ''' Pwd and UserId are filled only by SetSpecialFields from a single matching login row, and on
    ''' import they are handed to CreateWebLoginForTarget.
    ''' </summary>
    <JsonProperty("pwd")>
    <XmlElement(ElementName:="pwd")>
    <FieldID("10802")>
    Public Property Pwd As String

    <JsonProperty("userid")>
    <XmlElement(ElementName:="userid")>
    <FieldID("10817")>
    Public Property UserId As String

    <JsonProperty("xpectofields")>
    <XmlElement(ElementName:="xpectofield")>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set
            MyBase.MimevelFields = value
        End Set
    End Property

    <JsonProperty("person")>
    <XmlElement(ElementName:="person")>
    Public Property Person As clOpenDataPerson

    <JsonProperty("investmentsurveys")>
    <XmlElement(ElementName:="investmentsurvey")>
    Public Property Investmentsurvey As clOpenDataInvestmentSurvey()
        Get
            ' ToArray returns a new array, so a caller that edits the returned array does not
            ' change the list.
            Return mColInvestmentSurvey?.ToArray
        End Get
        Set(value As clOpenDataInvestmentSurvey())
            ' Creating the list if needed and then clearing it makes a set replace the contents
            ' rather than append. Setting Nothing leaves an empty list, so the getter then returns
            ' a zero-length array instead of Nothing.
            If mColInvestmentSurvey Is Nothing Then mColInvestmentSurvey = New List(Of clOpenDataInvestmentSurvey)
            mColInvestmentSurvey.Clear()
            If value Is Nothing Then Exit Property
            mColInvestmentSurvey.AddRange(value)
        End Set
    End Property

    <JsonProperty("events")>
    <XmlElement(ElementName:="event")>
    Public Property Events As clOpenDataEvent()
        Get
            ' Uses the same copy-out getter and replacing setter as Investmentsurvey.
            Return mColEvents?.ToArray
        End Get
        Set(value As clOpenDataEvent())
            If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
            mColEvents.Clear()
            If value Is Nothing Then Exit Property
            mColEvents.AddRange(value)
        End Set
    End Property

    <JsonProperty("properties")>
    <XmlElement(ElementName:="property")>
    Public Property Properties As clOpenDataProperty()
        Get
            Return mColProperties?.ToArray
        End Get
        Set(value As clOpenDataProperty())
            If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
            mColProperties.Clear()
            If value Is Nothing Then Exit Property
            mColProperties.AddRange(value)
        End Set
    End Property

    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set
            MyBase.CustomFields = value
        End Set
    End Property

    <JsonProperty("customobjects")>
    <XmlElement(ElementName:="customobject")>
    Public Property CustomObjects As clOpenDataCustomObject()
        Get
            Return mColCustomObjects?.ToArray
        End Get
        Set(value As clOpenDataCustomObject())
            If mColCustomObjects Is Nothing Then mColCustomObjects = New List(Of clOpenDataCustomObject)
            mColCustomObjects.Clear()
            If value Is Nothing Then Exit Property
            mColCustomObjects.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Appends to any list the CustomObjects setter already filled rather than replacing it.
    ''' </summary>
    Protected Overrides Sub SetCustomObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        If mColCustomObjects Is Nothing Then
            mColCustomObjects = New List(Of clOpenDataCustomObject)
        End If

        mColCustomObjects.AddRange(GetCustomObjects(oSettings, oTarget))
    End Sub

    Protected Overrides Sub SetObjects(ByVal oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        MyBase.SetObjects(oSettings, oTarget)

        ' When settings are Nothing or FillSubData is off, none of the steps below run, and Person
        ' and the lists keep their previous values.
        If Not oSettings Is Nothing AndAlso oSettings.FillSubData Then
            ' Joins AD to KU, restricted to the target identifier. The first row becomes Person,
            ' and later its key and owner filter the investment surveys.
            Dim oSQL = New clSQLQueryNew(xtbl.AD.Table)
            oSQL.Fields.AddRange(xtbl.AD.Table.Fields)
            oSQL.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            Dim oRow = oSQL.GetFirstRowData(oSettings.DataBlock)
            Person = New clOpenDataPerson(oSettings, oRow)

            If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
            ' With central events enabled, events come from the shared loader; otherwise EK is
            ' queried directly.
            If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                mColEvents.AddRange(clOpenDataEvent.GetOpendataEventsForTarget(oSettings, oTarget))
            Else
                ' Listing "72000" in ExcludeFields skips the direct EK lookup entirely, which
                ' leaves the events list empty.
                If Not oSettings.ExcludeFields.Contains("72000") Then
                    Dim oSQLEvent = New clSQLQueryNew(xtbl.EK.Table)
                    oSQLEvent.Where.AddSimplePart("72610", oTarget.Key)
                    oSQLEvent.Where.AddSimplePart("72999", oTarget.Owner)
                    ' Events and properties are read from the same EK table and told apart by
                    ' "72801": False here, True in the properties query below.
                    oSQLEvent.Where.AddSimplePart("72801", False)
                    ' The document filter is added only when AllowedDocuments is non-empty; an
                    ' empty array applies no restriction.
                    If oSettings.AllowedDocuments.Length > 0 Then oSQLEvent.Where.Parts.Add(New clSQLQueryNew.clConditionIn("72809", oSettings.AllowedDocuments))

                    For Each oReg In oSQLEvent.GetRowDataList(oSettings.DataBlock)
                        If mdOpenData.CheckRowForRequiredFields(oReg, oSettings.MetaInfo) Then
                            ' A row with an empty "72007" is always kept. Otherwise its value must
                            ' end with one of AllowedFileExtensions; for example, a value ending
                            ' in ".pdf" passes only if some allowed entry matches that ending.
                            If oReg.FieldData("72007").Empty OrElse oReg.FieldData("72007").ValueString.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then
                                mColEvents.Add(New clOpenDataEvent(oSettings, oReg))
                            End If
                        End If
                    Next
                End If
            End If

            If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
            If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                mColProperties.AddRange(clOpenDataProperty.GetOpendataPropertiesForTarget(oSettings, oTarget))
            Else
                If Not oSettings.ExcludeFields.Contains("72000") Then
                    Dim oSQLEvent = New clSQLQueryNew(xtbl.EK.Table)
                    oSQLEvent.Where.AddSimplePart("72610", oTarget.Key)
                    oSQLEvent.Where.AddSimplePart("72999", oTarget.Owner)
                    oSQLEvent.Where.AddSimplePart("72801", True)

                    For Each oReg In oSQLEvent.GetRowDataList(oSettings.DataBlock)
                        ' Properties skip the file-extension check but still need the required
                        ' fields named in MetaInfo.
                        If mdOpenData.CheckRowForRequiredFields(oReg, oSettings.MetaInfo) Then
                            mColProperties.Add(New clOpenDataProperty(oSettings, oReg))
                        End If
                    Next
                End If
            End If


            If mColInvestmentSurvey Is Nothing Then mColInvestmentSurvey = New List(Of clOpenDataInvestmentSurvey)
            ' Survey rows are filtered by the person row's key and owner from the earlier join,
            ' not by oTarget.
            If Not oSettings.ExcludeFields.Contains("15000") Then
                Dim oSQLInvestmentSurvey = New clSQLQueryNew(xtbl.AE.Table)
                oSQLInvestmentSurvey.Fields.AddRange(xtbl.AE.Table.Fields)
                oSQLInvestmentSurvey.Where.AddSimplePart("156B0", oRow.Key)
                oSQLInvestmentSurvey.Where.AddSimplePart("15999", oRow.Owner)

                For Each oReg In oSQLInvestmentSurvey.GetRowDataList(oSettings.DataBlock)
                    mColInvestmentSurvey.Add(New clOpenDataInvestmentSurvey(oSettings, oReg))
                Next
            End If

            ' Bank accounts and wallets are looked up for the customer target but stored on
            ' Person, replacing any arrays it already held.
            Person.Bankaccounts = clOpenDataBankAccount.GetBankAccountsForTarget(oSettings, oTarget).ToArray
            Person.Wallets = clOpenDataWallet.GetWalletsForTarget(oSettings, oTarget).ToArray
        End If
    End Sub

    ''' <inheritdoc />
    Protected Overrides Sub ImportSubObjectsBefore(oSettings As clOpenDataSettings, ByVal strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)
        ' Importing the person here, ahead of the after-hook, lets SetReferences and
        ' ImportSubObjectsAfter resolve an identifier from Person.Key.
        Person.Import(oSettings, strOpendataUser)
    End Sub

    ''' <inheritdoc />
    Protected Overrides Sub ImportSubObjectsAfter(oSettings As clOpenDataSettings, ByVal strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)
        ' The customer identifier is resolved once from this object's Key with table "10", then
        ' reused for the login, events, properties and custom objects.
        Dim oRiTarget = GetIdentifierForOpenDataReference(oSettings, Key, "10", GetOwner(oSettings))

        ' The web login receives Pwd and UserId plus the person's existing row, found by a primary
        ' key built from Person.Key, "B0" and OpendataOwner.
        Call CreateWebLoginForTarget(oSettings.DataBlock, oSettings, oRiTarget, Pwd, UserId, Me, oSettings.DataBlock.QueryRow(GetPrimaryKeyForOpenDataReference(Person.Key, "B0", oSettings.OpendataOwner)))

        If Not mColEvents Is Nothing Then
            For Each mEintrag In mColEvents
                mEintrag.Import(oSettings, strOpendataUser, oRiTarget)
            Next
        End If


        If Not mColProperties Is Nothing Then
            For Each mEintrag In mColProperties
                mEintrag.Import(oSettings, strOpendataUser, oRiTarget)
            Next
        End If

        If Not mColInvestmentSurvey Is Nothing Then
            For Each mEintrag In mColInvestmentSurvey
                ' Surveys attach to the person identifier rather than oRiTarget, mirroring export,
                ' where they were read by the person row's key.
                mEintrag.Import(oSettings, strOpendataUser, GetIdentifierForOpenDataReference(oSettings, Person.Key, "B0", GetOwner(oSettings)))
            Next
        End If

        If Not mColCustomObjects Is Nothing Then
            For Each oCo In mColCustomObjects
                oCo.Import(oSettings, strOpendataUser, oRiTarget)
            Next
        End If
    End Sub

    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        ' When credential export is off, both values are cleared, so no login data stays on the
        ' object.
        If oSettings.ExportPortalLoginCredentials Then
            'FieldMap Switch doesn't work on development DB
            If mdGlobals.FieldMap.ContainsKey("10802") = False OrElse mdGlobals.Settings.DBProps.CustomerWebLoginField.Value = "weblogin" Then

                Dim oSQLLogin = New clSQLQueryNew(xtbl.WL.Table)
                oSQLLogin.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRow.Identifier, "45807", "45999", "45803"))
                oSQLLogin.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("45810"))
                Dim LoginList = oSQLLogin.GetRowDataList(oSettings.DataBlock)

                ' Values are copied only when exactly one open login row matches; zero or several
                ' rows leave Pwd and UserId unchanged. The stored "45805" must also start with
                ' "$BCRYPT" or "$MD5", and "45804" must be non-empty.
                If LoginList.Count = 1 AndAlso LoginList.Item(0).FieldData("45805").ValueString.StartsWithAnyOfCI("$BCRYPT", "$MD5") AndAlso LoginList.Item(0).FieldData("45804").Empty = False Then
                    Pwd = LoginList.Item(0).FieldData("45805").ValueStringNullable

                    UserId = LoginList.Item(0).FieldData("45804").ValueStringNullable
                End If
            End If
        Else
            Pwd = Nothing
            UserId = Nothing
        End If
    End Sub

    Protected Overrides Sub SetReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)
        ' Writes the person's key into "106B0", resolved with AD's default owner rather than
        ' GetOwner.
        oRow.SetFieldData("106B0", GetIdentifierForOpenDataReference(oSettings, Person.Key, "B0", eAgentur.xtbl.AD.Table.DefaultOwner).Key)
    End Sub
End Class
