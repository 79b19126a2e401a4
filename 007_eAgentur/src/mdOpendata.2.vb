' Maps two open-data record types, affiliates and bank accounts, between database rows and
' JSON/XML. Each property is tied to a database field by its FieldID attribute, and each class is
' tied to a table by TableID. The overridden hooks of clOpenDataObject do the type-specific work.
' On export, SetObjects fills the affiliate's person, events and properties, and it also fills the
' person's bank accounts and wallets through the shared GetBankAccountsForTarget. SetSpecialFields
' then adjusts login fields or account-type fields. On import, the person is handled in the Before
' hook, and events, properties and custom objects are imported in the After hook against the
' affiliate's resolved row identifier.
Imports mimevel
Imports System.Xml.Serialization
Imports System.Data.Common
Imports eAgentur.mdOpenData
Imports Newtonsoft.Json

<Serializable()>
<XmlType(TypeName:="affiliate")>
Public Class clOpenDataAffiliate
    Inherits clOpenDataObject

    ''' <summary>
    ''' Backing lists for the array properties below. They stay Nothing until a setter or SetObjects
    ''' creates them, and until then the getters return Nothing rather than an empty array.
    ''' </summary>
    Private mColEvents As List(Of clOpenDataEvent)
    Private mColProperties As List(Of clOpenDataProperty)
    Private mColCustomObjects As List(Of clOpenDataCustomObject)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            ' Passed with Key to GetIdentifierForOpenDataReference when imported sub-objects need
            ' the affiliate's row. GetBankAccountsForTarget checks for the same "50" to choose its
            ' joins.
            Return "50"
        End Get
    End Property


    ''' <summary>
    ''' Bound to field 50802 by FieldID. SetSpecialFields may replace it with a hash from a login
    ''' row or clear it, and ImportSubObjectsAfter passes it with UserId to CreateWebLoginForTarget.
    ''' </summary>
    <JsonProperty("pwd")>
    <XmlElement(ElementName:="pwd")>
    <FieldID("50802")>
    Public Property Pwd As String


    <JsonProperty("userid")>
    <XmlElement(ElementName:="userid")>
    <FieldID("50803")>
    Public Property UserId As String

    ''' <summary>
    ''' Overridden only to give the base class's fields the JSON name xpectofields and the XML
    ''' element xpectofield. The values are still stored in the base.
    ''' </summary>
    <JsonProperty("xpectofields")>
    <XmlElement(ElementName:="xpectofield")>
    Public Overrides Property MimevelFields() As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    ''' <summary>
    ''' Built in SetObjects from the first row of the AD/BE join. ImportSubObjectsBefore,
    ''' ImportSubObjectsAfter and SetReferences all read it without a null check, so an imported
    ''' affiliate must carry a person.
    ''' </summary>
    <JsonProperty("person")>
    <XmlElement(ElementName:="person")>
    Public Property Person As clOpenDataPerson

    ''' <summary>
    ''' The getter returns a new array copied from the list, so changing that array does not change
    ''' the affiliate. The setter replaces the whole content, and assigning Nothing leaves an empty
    ''' list instead of Nothing.
    ''' </summary>
    <JsonProperty("events")>
    <XmlElement(ElementName:="event")>
    Public Property Events As clOpenDataEvent()
        Get
            Return mColEvents?.ToArray
        End Get
        Set(value As clOpenDataEvent())
            If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
            mColEvents.Clear()
            If value IsNot Nothing Then mColEvents.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Same copy-in/copy-out behavior as Events. Both lists are filled from the same table and are
    ''' told apart by field 71801 in SetObjects.
    ''' </summary>
    <JsonProperty("properties")>
    <XmlElement(ElementName:="property")>
    Public Property Properties As clOpenDataProperty()
        Get
            Return mColProperties?.ToArray
        End Get
        Set(value As clOpenDataProperty())
            If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
            mColProperties.Clear()
            If value IsNot Nothing Then mColProperties.AddRange(value)
        End Set
    End Property


    ''' <summary>
    ''' Overridden only to attach the customfields/customfield serialization names. Storage stays in
    ''' the base.
    ''' </summary>
    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

    ''' <summary>
    ''' Same copy-in/copy-out behavior as Events. SetCustomObjects later appends to the same list.
    ''' </summary>
    <JsonProperty("customobjects")>
    <XmlElement(ElementName:="customobject")>
    Public Property CustomObjects As clOpenDataCustomObject()
        Get
            Return mColCustomObjects?.ToArray
        End Get
        Set(value As clOpenDataCustomObject())
            If mColCustomObjects Is Nothing Then mColCustomObjects = New List(Of clOpenDataCustomObject)
            mColCustomObjects.Clear()
            If value IsNot Nothing Then mColCustomObjects.AddRange(value)
        End Set
    End Property

    Protected Overrides Sub SetCustomObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        ' Appends rather than replaces, so objects already assigned through the CustomObjects
        ' property stay in the list.
        If mColCustomObjects Is Nothing Then mColCustomObjects = New List(Of clOpenDataCustomObject)
        mColCustomObjects.AddRange(GetCustomObjects(oSettings, oTarget))
    End Sub

    Protected Overrides Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        ' The base part runs first. All sub-data below is loaded only when FillSubData is set, and
        ' it is skipped when oSettings is Nothing.
        MyBase.SetObjects(oSettings, oTarget)

        If oSettings IsNot Nothing AndAlso oSettings.FillSubData Then
            ' The person comes from the AD table joined with BE and filtered to the target row.
            ' Only the first result is used.
            Dim oQuery = New clSQLQueryNew(xtbl.AD.Table)
            oQuery.Fields.AddRange(xtbl.AD.Table.Fields)
            oQuery.From.AddTable(xtbl.BE.Table, JOIN_TYPE.INNER_JOIN)
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            Dim oEmployeeData = oQuery.GetFirstRowData(oSettings.DataBlock)
            Me.Person = New clOpenDataPerson(oSettings, oEmployeeData)

            If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
            ' With central events enabled, retrieval is delegated to clOpenDataEvent; otherwise
            ' the EB table is queried directly. In both cases the results are appended to whatever
            ' the list already holds.
            If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                mColEvents.AddRange(clOpenDataEvent.GetOpendataEventsForTarget(oSettings, oTarget))
            Else
                ' Field 71000 in ExcludeFields turns off both the local event query and the local
                ' property query.
                If Not oSettings.ExcludeFields.Contains("71000") Then
                    Dim oQueryEvent = New clSQLQueryNew(xtbl.EB.Table)
                    ' Rows belong to this affiliate through the key in 71650 and the owner in
                    ' 71999. Here 71801 False selects events, and the property query below takes
                    ' 71801 True.
                    oQueryEvent.Where.AddSimplePart("71650", oTarget.Key)
                    oQueryEvent.Where.AddSimplePart("71999", oTarget.Owner)
                    oQueryEvent.Where.AddSimplePart("71801", False)
                    ' Filterung nach erlaubten Dokumenten
                    If oSettings.AllowedDocuments.Length > 0 Then
                        ' Reached only when AllowedDocuments is non-empty. When it is empty, rows
                        ' are not restricted by field 71809.
                        oQueryEvent.Where.Parts.Add(New clSQLQueryNew.clConditionIn("71809", oSettings.AllowedDocuments))
                    End If
                    For Each oRowEvent In oQueryEvent.GetRowDataList(oSettings.DataBlock)
                        ' Rows that fail CheckRowForRequiredFields against the metadata are
                        ' skipped without error.
                        If mdOpenData.CheckRowForRequiredFields(oRowEvent, oSettings.MetaInfo) Then
                            ' Event-Dokument Prüfung 
                            If oRowEvent.FieldData("71007").Empty = False Then
                                ' A row with a value in 71007 is kept only if that value ends with
                                ' an allowed extension. For example, with AllowedFileExtensions
                                ' {".pdf"}, "x.pdf" is kept and "x.exe" is dropped. Rows with
                                ' 71007 empty are kept.
                                If oRowEvent.FieldData("71007").ValueString.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then
                                    mColEvents.Add(New clOpenDataEvent(oSettings, oRowEvent))
                                End If
                            Else
                                mColEvents.Add(New clOpenDataEvent(oSettings, oRowEvent))
                            End If
                        End If
                    Next
                End If
            End If

            ' Properties follow the same central-or-local choice as events, but without the
            ' document and extension filters.
            If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
            If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                mColProperties.AddRange(clOpenDataProperty.GetOpendataPropertiesForTarget(oSettings, oTarget))
            Else
                If Not oSettings.ExcludeFields.Contains("71000") Then
                    Dim oQueryEvent = New clSQLQueryNew(xtbl.EB.Table)
                    oQueryEvent.Where.AddSimplePart("71650", oTarget.Key)
                    oQueryEvent.Where.AddSimplePart("71999", oTarget.Owner)
                    oQueryEvent.Where.AddSimplePart("71801", True)
                    For Each oRowProperty In oQueryEvent.GetRowDataList(oSettings.DataBlock)
                        If mdOpenData.CheckRowForRequiredFields(oRowProperty, oSettings.MetaInfo) Then
                            mColProperties.Add(New clOpenDataProperty(oSettings, oRowProperty))

                        End If
                    Next

                End If
            End If

            ' Bank accounts and wallets are looked up for the affiliate target, not for the
            ' person, and are stored on Person. Person was assigned above, so it is not Nothing
            ' here.
            Person.Bankaccounts = clOpenDataBankAccount.GetBankAccountsForTarget(oSettings, oTarget).ToArray
            Person.Wallets = clOpenDataWallet.GetWalletsForTarget(oSettings, oTarget).ToArray


        End If

    End Sub

    Protected Overrides Sub ImportSubObjectsBefore(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)
        ' The person is imported in the Before hook, so its B0 row can exist by the time
        ' ImportSubObjectsAfter looks it up by primary key.
        Me.Person.Import(oSettings, strOpendataUser)
    End Sub

    Protected Overrides Sub ImportSubObjectsAfter(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)
        Dim strOwner = GetOwner(oSettings)
        ' Resolves this affiliate's row identifier from its Key, TableID "50" and owner. That
        ' identifier, Pwd, UserId and the person's row found by primary key go to
        ' CreateWebLoginForTarget, and every sub-object below is imported against the same
        ' identifier.
        Dim oRiCarer = GetIdentifierForOpenDataReference(oSettings, Me.Key, Me.TableID, strOwner)
        ' Portal-Passwort hinzufügen
        CreateWebLoginForTarget(oSettings.DataBlock, oSettings, oRiCarer, Me.Pwd, Me.UserId, Me, oSettings.DataBlock.QueryRow(mdOpenData.GetPrimaryKeyForOpenDataReference(Me.Person.Key, "B0", oSettings.OpendataOwner)))

        ' Events, properties and custom objects are imported in that order. A list that was never
        ' created is skipped.
        If mColEvents IsNot Nothing Then
            For Each oEvent In mColEvents
                oEvent.Import(oSettings, strOpendataUser, oRiCarer)
            Next
        End If
        If mColProperties IsNot Nothing Then
            For Each oProperty In mColProperties
                oProperty.Import(oSettings, strOpendataUser, oRiCarer)
            Next
        End If
        If mColCustomObjects IsNot Nothing Then
            For Each oCustomObject In mColCustomObjects
                oCustomObject.Import(oSettings, strOpendataUser, oRiCarer)
            Next
        End If

    End Sub

    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        ' When the export of login credentials is off, Pwd and UserId are cleared so they are not
        ' exported.
        If oSettings.ExportPortalLoginCredentials Then
            ' falls es keine Portlogin in der Businessunit gibt oder die Prefsetzung auf WebLogin steht, dann WebLogin-Infos nehmen (falls existiert)
            If mdGlobals.FieldMap.ContainsKey("50802") = False OrElse mdGlobals.Settings.DBProps.CarerWebLoginField.Value = "weblogin" Then
                Dim oQueryLogins = New clSQLQueryNew(xtbl.WL.Table)
                ' Login rows are matched to this row through fields 45807, 45999 and 45803. Only
                ' rows with 45810 empty or null count.
                oQueryLogins.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRow.Identifier, "45807", "45999", "45803"))
                oQueryLogins.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("45810"))
                Dim colLogins = oQueryLogins.GetRowDataList(oSettings.DataBlock)
                ' Only a single match is used. Zero or several matching logins leave Pwd and
                ' UserId as they were.
                If colLogins.Count = 1 Then
                    ' Only a value in 45805 starting with $BCRYPT or $MD5 is taken, and only when
                    ' 45804 has a value. That value is then exported as Pwd without change, with
                    ' 45804 as UserId.
                    If colLogins(0).FieldData("45805").ValueString.StartsWithAnyOfCI("$BCRYPT", "$MD5") Then
                        ' Hash direkt verwenden
                        If colLogins(0).FieldData("45804").Empty = False Then
                            Me.Pwd = colLogins(0).FieldData("45805").ValueStringNullable
                            Me.UserId = colLogins(0).FieldData("45804").ValueStringNullable
                        End If
                    End If
                End If
            End If
        Else
            Me.Pwd = Nothing
            Me.UserId = Nothing
        End If
    End Sub

    Protected Overrides Sub SetReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)
        ' Stores in 506B0 the key of the person's B0 row, resolved from Person.Key with the AD
        ' table's default owner. GetBankAccountsForTarget joins on this same 506B0 when the target
        ' is table "50".
        oRow.SetFieldData("506B0", GetIdentifierForOpenDataReference(oSettings, Me.Person.Key, "B0", xtbl.AD.Table.DefaultOwner).Key)
    End Sub

End Class

<Serializable()>
<XmlType(TypeName:="bankaccount")>
Public Class clOpenDataBankAccount
    Inherits clOpenDataObject

    ''' <summary>
    ''' Backing list for Usages. It stays Nothing until Usages is assigned.
    ''' </summary>
    Private mColUsages As List(Of clOpenDataAccountUsage)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "B2"
        End Get
    End Property


    <JsonProperty("accountholder")>
    <XmlElement(ElementName:="accountholder")>
    <FieldID("B2800")>
    Public Property Accountholder As String

    <JsonProperty("bic")>
    <XmlElement(ElementName:="bic")>
    <FieldID("B2801")>
    Public Property BIC As String

    <JsonProperty("iban")>
    <XmlElement(ElementName:="iban")>
    <FieldID("B2802")>
    Public Property IBAN As String

    <JsonProperty("portfolionumber")>
    <XmlElement(ElementName:="portfolionumber")>
    <FieldID("B2805")>
    Public Property Portfolionumber As String

    ''' <summary>
    ''' Name des zugeordneten Bankinstituts (lt. Stammdaten)
    ''' </summary>
    <JsonProperty("bank")>
    <XmlElement(ElementName:="bank")>
    <FieldID("B2803")>
    Public Property Bank As String

    <JsonProperty("country")>
    <XmlElement(ElementName:="country")>
    <FieldID("B2806")>
    Public Property Country As String

    <JsonProperty("currency")>
    <XmlElement(ElementName:="currency")>
    <FieldID("B2809")>
    Public Property Currency As String

    ''' <summary>
    ''' SetSpecialFields overwrites this with whether field B23B0 has a value.
    ''' </summary>
    <JsonProperty("sharedaccount")>
    <XmlElement(ElementName:="sharedaccount")>
    <FieldID("B2810")>
    Public Property Sharedaccount As Boolean

    ''' <summary>
    ''' Field B2807 decides whether IBAN or Portfolionumber is kept. See SetSpecialFields and
    ''' GetSpecialFields.
    ''' </summary>
    <JsonProperty("type")>
    <XmlElement(ElementName:="type")>
    <FieldID("B2807")>
    Public Property Type As String

    <JsonProperty("xpectofields")>
    <XmlElement(ElementName:="xpectofield")>
    Public Overrides Property MimevelFields() As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    ''' <summary>
    ''' Same copy-in/copy-out behavior as the affiliate's arrays. GetBankAccountsForTarget fills it
    ''' for each account.
    ''' </summary>
    <JsonProperty("usages")>
    <XmlElement(ElementName:="usage")>
    Public Property Usages As clOpenDataAccountUsage()
        Get
            Return mColUsages?.ToArray
        End Get
        Set(value As clOpenDataAccountUsage())
            If mColUsages Is Nothing Then mColUsages = New List(Of clOpenDataAccountUsage)
            mColUsages.Clear()
            If value IsNot Nothing Then mColUsages.AddRange(value)
        End Set
    End Property

    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        ' A type of 1 keeps the portfolio number and drops the IBAN. Any other value keeps the
        ' IBAN and drops the portfolio number, so at most one of the two is exported.
        If oRow.FieldData("B2807").ValueInteger = 1 Then Me.IBAN = Nothing Else Me.Portfolionumber = Nothing
        Me.Sharedaccount = Not oRow.FieldData("B23B0").Empty
    End Sub

    ''' <summary>
    ''' Adds B2807 to the base's special fields: 0 when IBAN has a value, 1 otherwise. For example,
    ''' an account with only a portfolio number gets type 1, which SetSpecialFields maps back to
    ''' keeping the portfolio number.
    ''' </summary>
    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim specialFields = MyBase.GetSpecialFields(oSettings, riTarget)
        If IsNotEmpty(Me.IBAN) Then
            specialFields.Add(New clRowData.clFieldData("B2807", 0))
        Else
            specialFields.Add(New clRowData.clFieldData("B2807", 1))
        End If
        Return specialFields
    End Function

    Public Shared Function GetBankAccountsForTarget(oSettings As clOpenDataSettings, oTarget As clRowIdentifier) As List(Of clOpenDataBankAccount)
        Dim colBankaccounts = New List(Of clOpenDataBankAccount)
        ' WithOutBankAccounts, or B2000 listed in ExcludeFields, yields an empty list.
        If oSettings.WithOutBankAccounts = False Then
            If oSettings.ExcludeFields.Contains("B2000") Then Return colBankaccounts
            Dim oQueryKontoverbindungen = New clSQLQueryNew(xtbl.KV.Table)
            oQueryKontoverbindungen.Fields.AddRange(xtbl.KV.Table.Fields)
            ' Only rows with 0 or 1 in B2807 are returned, which are the two values
            ' GetSpecialFields writes.
            oQueryKontoverbindungen.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B2807", {0, 1}))
            ' Contract-only mode serves targets of table "20" only. Any other table gets an empty
            ' list.
            If oSettings.OnlyContractBankAccounts AndAlso oTarget.TableID <> "20" Then Return colBankaccounts
            If oSettings.OnlyContractBankAccounts Then
                Dim sqlParams As New List(Of DbParameter)
                ' get Unterkunft clRowidentifier
                Dim riUnterkunft = New clRowIdentifier(mdTypes.MakeText(oSettings.DataBlock.GetDom("20610", enDOMFunction.DOMFirst, {"20000", oTarget.Key}, {"20999", oTarget.Owner})), xtbl.KU.Table)
                If riUnterkunft.IsEmpty Then Return colBankaccounts
                sqlParams.Add(mdGlobals.DBLayer.NewParameter("@MgNr", riUnterkunft.Key))
                sqlParams.Add(mdGlobals.DBLayer.NewParameter("@Owner", riUnterkunft.Owner))
                If oTarget.TableID = "20" Then
                    sqlParams.Add(mdGlobals.DBLayer.NewParameter("@Produkt", oTarget.Owner))
                    sqlParams.Add(mdGlobals.DBLayer.NewParameter("@VertragsNr", oTarget.Key))
                Else
                    sqlParams.Add(mdGlobals.DBLayer.NewParameter("@Produkt", ""))
                    sqlParams.Add(mdGlobals.DBLayer.NewParameter("@VertragsNr", ""))
                End If

                ' Restricts B2000 to the KV_ID values returned by the database function
                ' GetZweckkontenList. The function receives the KU key and owner plus the target's
                ' owner and key.
                oQueryKontoverbindungen.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B2000", oSettings.DataBlock.GetDataEngine().GetListFromQuery("SELECT KV_ID FROM GetZweckkontenList(@MgNr, @Owner, @Produkt, @VertragsNr)", False, False, sqlParams.ToArray(), True, -1)))
            Else
                ' Without contract-only mode, the join path depends on the target table. B0
                ' filters directly on B26B0, 10 and 20 add AD and KU (and VT for 20), and 50
                ' reaches B0 through its 506B0 reference.
                If oTarget.TableID = "B0" Then
                    oQueryKontoverbindungen.Where.AddSimplePart("B26B0", oTarget.Key)
                ElseIf oTarget.TableID = "10" Then
                    oQueryKontoverbindungen.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
                    oQueryKontoverbindungen.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
                    oQueryKontoverbindungen.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
                ElseIf oTarget.TableID = "50" Then
                    oQueryKontoverbindungen.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
                    oQueryKontoverbindungen.From.AddTable(xtbl.BE.Table, JOIN_TYPE.INNER_JOIN, New JoinMapEntry("B0", "50", "B0000", "506B0", "B0999", "50999"))
                    oQueryKontoverbindungen.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
                ElseIf oTarget.TableID = "20" Then
                    oQueryKontoverbindungen.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
                    oQueryKontoverbindungen.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
                    oQueryKontoverbindungen.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
                    oQueryKontoverbindungen.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
                End If
            End If

            ' Each row that passes the required-field check becomes an account, and its usages are
            ' loaded from that row and the original target.
            For Each oRowBankAccount In oQueryKontoverbindungen.GetRowDataList(oSettings.DataBlock)
                If mdOpenData.CheckRowForRequiredFields(oRowBankAccount, oSettings.MetaInfo) = False Then Continue For

                Dim newBankaccount = New clOpenDataBankAccount(oSettings, oRowBankAccount)
                newBankaccount.Usages = clOpenDataAccountUsage.GetOpendataAccountUsagesForTarget(oSettings, oRowBankAccount, oTarget).ToArray
                colBankaccounts.Add(newBankaccount)
            Next
        End If
        Return colBankaccounts
    End Function

    Protected Overrides Sub SetReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)
        ' Only a B0 parent is accepted, and B26B0 gets its key. Any other target, or a missing
        ' one, throws clOpenDataException with the table ID in the message.
        If riTarget IsNot Nothing AndAlso riTarget.TableID = "B0" Then
            oRow.SetFieldData("B26B0", riTarget.Key)
        Else
            Throw New clOpenDataException(_TF("Set Referenz BankAccount falsche TableID {0}", riTarget?.TableID))
        End If
    End Sub

End Class
