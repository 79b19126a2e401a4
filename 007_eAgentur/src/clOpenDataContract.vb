' Converts a contract record between its database row and a JSON/XML exchange object, in both
' directions. For export, SetSpecialFields turns the row owner and affiliate key into Product and
' Affiliate, and SetObjects loads the customer, events, properties, bank accounts and wallets from
' related tables. For import, GetSpecialFields, GetOwner and SetReferences turn the object back
' into contract field values. ImportSubObjectsBefore checks product rights and existence and
' imports the customer. ImportSubObjectsAfter imports the child collections against the contract
' identifier found by Key. Product is the shared pivot: the ProductExportAliases map translates
' between the row owner and the exported product name in both directions.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports mimevel.crypto


''' <summary>
''' Each collection property below uses XmlElement on an array, so XmlSerializer writes the items as
''' repeated sibling elements with the singular name and no wrapper, while JSON uses a plural array
''' name.
''' </summary>
<Serializable()>
<XmlType(TypeName:="contract")>
Public Class clOpenDataContract
	Inherits clOpenDataObject

#Region "Constructors"

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal oSettings As clOpenDataSettings, ByVal oRow As clRowData)
		MyBase.New(oSettings, oRow)
	End Sub

#End Region

	Public Overrides ReadOnly Property TableID() As String
		Get
			' Table ID of the contract row; the contract's field IDs begin with this number, and
			' ImportSubObjectsAfter passes the same "20" to resolve the contract reference.
			Return "20"
		End Get
	End Property

#Region "Standard Elements"

	<JsonProperty("product")>
	<XmlElement("product")>
	Public Property Product As String

	<JsonProperty("contractno")>
	<XmlElement("contractno")>
	<FieldIDGetOnly("20000")>
	Public Property Contractno As String

	<JsonProperty("affiliate")>
	<XmlElement("affiliate")>
	<FieldID("20650")>
	Public Property Affiliate As String

	<JsonProperty("campaign")>
	<XmlElement("campaign")>
	<FieldID("2069G")>
	Public Property Campaign As String

	''' <summary>
	''' With DefaultValue(0) XmlSerializer leaves out the element when the value is 0, and
	''' EmitDefaultValue:=False does the same for DataContractSerializer; Share below has neither,
	''' so a 0 share is always written.
	''' </summary>
	<JsonProperty("agio")>
	<XmlElement("agio")>
	<FieldID("20809")>
	<DataMember(EmitDefaultValue:=False)>
	<DefaultValue(0R)>
	Public Property Agio As Double

	<JsonProperty("agiodiscountaf")>
	<XmlElement("agiodiscountaf")>
	<FieldID("20833")>
	<DataMember(EmitDefaultValue:=False)>
	<DefaultValue(0R)>
	Public Property AgioDiscount As Double

	<JsonProperty("share")>
	<XmlElement("share")>
	<FieldID("20006")>
	Public Property Share As Double

	<JsonProperty("units")>
	<XmlElement("units")>
	<FieldID("20810")>
	<DataMember(EmitDefaultValue:=False)>
	<DefaultValue(0R)>
	Public Property Units As Double

	<JsonProperty("interestrate")>
	<XmlElement("interestrate")>
	<FieldID("20817")>
	<DataMember(EmitDefaultValue:=False)>
	<DefaultValue(0R)>
	Public Property Interestrate As Double

	''' <summary>
	''' DefaultValueHandling.Ignore drops an unset Date (its default value) from JSON, and DataType
	''' "date" makes XmlSerializer write only the date part.
	''' </summary>
	<JsonProperty("signed", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	<JsonConverter(GetType(clOpenDataDateConverter))>
	<XmlElement("signed", DataType:="date")>
	<FieldID("20021")>
	<DataMember(EmitDefaultValue:=False)>
	Public Property Signed As Date

	<JsonProperty("accepted", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	<JsonConverter(GetType(clOpenDataDateConverter))>
	<XmlElement("accepted", DataType:="date")>
	<FieldID("20801")>
	<DataMember(EmitDefaultValue:=False)>
	Public Property Accepted As Date

	<JsonProperty("start", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	<JsonConverter(GetType(clOpenDataDateConverter))>
	<XmlElement("start", DataType:="date")>
	<FieldID("20819")>
	<DataMember(EmitDefaultValue:=False)>
	Public Property StartDate As Date

	<JsonProperty("end", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	<JsonConverter(GetType(clOpenDataDateConverter))>
	<XmlElement("end", DataType:="date")>
	<FieldID("20820")>
	<DataMember(EmitDefaultValue:=False)>
	Public Property EndDate As Date

	<JsonProperty("xpectofields")>
	<XmlElement("xpectofield")>
	Public Overrides Property MimevelFields As clMimevelField()
		Get
			Return MyBase.MimevelFields
		End Get
		Set(value As clMimevelField())
			MyBase.MimevelFields = value
		End Set
	End Property

	<JsonProperty("customer")>
	<XmlElement("customer")>
	Public Property Customer As clOpenDataCustomer

	''' <summary>
	''' The getter returns Nothing while the backing list was never created, so an untouched object
	''' emits no events. The setter replaces the list content, and assigning Nothing leaves an empty
	''' list.
	''' </summary>
	<JsonProperty("events")>
	<XmlElement("event")>
	Public Property Events() As clOpenDataEvent()
		Get
			' ToArray returns a new array, so changing the returned array does not change the
			' stored events.
			Return mColEvents?.ToArray
		End Get
		Set(value() As clOpenDataEvent)
			If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
			mColEvents.Clear()
			If value IsNot Nothing Then mColEvents.AddRange(value)
		End Set
	End Property
	Private mColEvents As List(Of clOpenDataEvent)

	<JsonProperty("properties")>
	<XmlElement("property")>
	Public Property Properties() As clOpenDataProperty()
		Get
			Return mColProperties?.ToArray
		End Get
		Set(value() As clOpenDataProperty)
			If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
			mColProperties.Clear()
			If value IsNot Nothing Then mColProperties.AddRange(value)
		End Set
	End Property
	Private mColProperties As List(Of clOpenDataProperty)


	<JsonProperty("customfields")>
	<XmlElement("customfield")>
	Public Overrides Property CustomFields As clCustomField()
		Get
			Return MyBase.CustomFields
		End Get
		Set(value As clCustomField())
			MyBase.CustomFields = value
		End Set
	End Property

	<JsonProperty("customobjects")>
	<XmlElement("customobject")>
	Public Property CustomObjects() As clOpenDataCustomObject()
		Get
			Return mColCustomObjects?.ToArray
		End Get
		Set(value() As clOpenDataCustomObject)
			If mColCustomObjects Is Nothing Then mColCustomObjects = New List(Of clOpenDataCustomObject)
			mColCustomObjects.Clear()
			If value IsNot Nothing Then mColCustomObjects.AddRange(value)
		End Set
	End Property
	Private mColCustomObjects As List(Of clOpenDataCustomObject)

	''' <summary>
	''' Appends to any existing custom objects instead of replacing them, so a second call adds the
	''' same objects again.
	''' </summary>
	Protected Overrides Sub SetCustomObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)

		If mColCustomObjects Is Nothing Then mColCustomObjects = New List(Of clOpenDataCustomObject)
		mColCustomObjects.AddRange(GetCustomObjects(oSettings, oTarget))

	End Sub


#End Region

#Region "New to Implement"

	''' <summary>
	''' Sub-objects are loaded only when FillSubData is set. The lists are appended to, not cleared.
	''' Events and properties come either from the central store or from EV rows linked to the
	''' contract by key (70620) and owner (70999).
	''' </summary>
	Protected Overrides Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)

		MyBase.SetObjects(oSettings, oTarget)

		If Not oSettings Is Nothing AndAlso oSettings.FillSubData Then

			' The customer is read through an inner join of KU with VT, filtered to the target
			' contract row, and the first row found is used.
			Dim cmd As New clSQLQueryNew(xtbl.KU.Table, enSqlFlags.None)
			cmd.Fields.AddRange(xtbl.KU.Table.Fields)
			cmd.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
			cmd.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
			Dim rowCustomer As clRowData = cmd.GetFirstRowData(oSettings.DataBlock)
			Customer = New clOpenDataCustomer(oSettings, rowCustomer)

			If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
			If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then

				mColEvents.AddRange(clOpenDataEvent.GetOpendataEventsForTarget(oSettings, oTarget))

			ElseIf Not oSettings.ExcludeFields.Contains("70000") Then

				' The non-central path is skipped entirely when field "70000" is excluded; the
				' same check guards the properties query below.
				Dim cmd2 As New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
				cmd2.Where.AddSimplePart("70620", oTarget.Key)
				cmd2.Where.AddSimplePart("70999", oTarget.Owner)
				' Field 70801 splits EV rows: rows with False become events, and rows with True
				' become properties in the query further down.
				cmd2.Where.AddSimplePart("70801", False)
				' An empty AllowedDocuments array applies no filter on 70809.
				If oSettings.AllowedDocuments.Length > 0 Then cmd2.Where.Parts.Add(New clSQLQueryNew.clConditionIn("70809", oSettings.AllowedDocuments))

				For Each row As clRowData In cmd2.GetRowDataList(oSettings.DataBlock)

					If CheckRowForRequiredFields(row, oSettings.MetaInfo, Nothing) Then
						' Rows with an empty 70007 are always kept. Otherwise the value must end
						' with an allowed extension: with ".pdf" allowed, "report.pdf" is kept and
						' "report.exe" is skipped.
						If Not row.FieldData("70007", Nothing).Empty Then
							If Not row.FieldData("70007", Nothing).ValueString.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) Then
								Continue For
							End If
						End If
						mColEvents.Add(New clOpenDataEvent(oSettings, row))
					End If

				Next

			End If

			If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
			If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then

				mColProperties.AddRange(clOpenDataProperty.GetOpendataPropertiesForTarget(oSettings, oTarget))

			ElseIf Not oSettings.ExcludeFields.Contains("70000") Then

				Dim cmd3 As New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
				cmd3.Where.AddSimplePart("70620", oTarget.Key)
				cmd3.Where.AddSimplePart("70999", oTarget.Owner)
				cmd3.Where.AddSimplePart("70801", True)

				For Each row As clRowData In cmd3.GetRowDataList(oSettings.DataBlock)
					If CheckRowForRequiredFields(row, oSettings.MetaInfo, Nothing) Then
						mColProperties.Add(New clOpenDataProperty(oSettings, row))
					End If
				Next

			End If

			' Bank accounts and wallets are attached only when the customer has a Person. Each
			' assignment replaces the previous array.
			If Not Customer.Person Is Nothing Then

				Customer.Person.Bankaccounts = clOpenDataBankAccount.GetBankAccountsForTarget(oSettings, oTarget).ToArray
				Customer.Person.Wallets = clOpenDataWallet.GetWalletsForTarget(oSettings, oTarget).ToArray

			End If

		End If

	End Sub

#End Region

	' Schreibt die speziellen Elemente/Attribute
	Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)

		' Product des Vertrags in der Datenbank ist der relevante

		If Not oSettings Is Nothing AndAlso oSettings.ProductExportAliases.ContainsKey(oRow.Owner) Then
			' Example: with aliases {"P1" → "Fund A"}, owner "P1" exports Product "Fund A", while
			' owner "P2" has no alias and is exported as "P2".
			Product = oSettings.ProductExportAliases(oRow.Owner)
		Else
			Product = oRow.Owner
		End If

		If Not oRow.FieldData("20650", Nothing).Empty Then
			' Field 20650 holds the key of a BE row. That row is queried, and its real key is
			' exported as Affiliate.
			Affiliate = GetRealKey(oSettings, oSettings.DataBlock.QueryRow(New clRowIdentifier(oRow.FieldData("20650", Nothing).ValueString, xtbl.BE.Table), False))
		End If

	End Sub

	Protected Overrides Function GetSpecialFields(ByVal oSettings As clOpenDataSettings, Optional ByVal riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)

		Dim cols As List(Of clRowData.clFieldData) = MyBase.GetSpecialFields(oSettings, riTarget)

		' Reverse of the alias mapping in SetSpecialFields: the key whose value equals Product
		' goes into 20999, so "Fund A" is written back as "P1".
		If Not oSettings Is Nothing AndAlso oSettings.ProductExportAliases.ContainsValue(Product) Then
			cols.Add(New clRowData.clFieldData("20999", oSettings.ProductExportAliases.GetKeyByValue(Product)))
		Else
			cols.Add(New clRowData.clFieldData("20999", Product))
		End If

		' The affiliate is resolved against table "50". If it is not found, DummyCarerKey is used
		' instead. If both are empty, no 20650 field is added.
		Dim strAffiliateKey As String = GetIdentifierForOpenDataReference(oSettings, Affiliate, "50", Nothing)?.Key
		If strAffiliateKey.IsNotEmpty Then
			cols.Add(New clRowData.clFieldData("20650", strAffiliateKey))

		ElseIf oSettings.DummyCarerKey.IsNotEmpty Then

			If oSettings.DummyCarerKey.IsNotEmpty Then
				cols.Add(New clRowData.clFieldData("20650", oSettings.DummyCarerKey))
			Else
				If Affiliate.IsEmpty Then
					Throw New mdEService.clOpenDataExternalException("Affiliate property/element is empty, a value must be provided.")
				Else
					Throw New mdEService.clOpenDataExternalException($"Affiliate with key {Affiliate} cannot be found.")
				End If
			End If
		End If

		cols.Add(New clRowData.clFieldData("20003", GetOwner(oSettings)))

		' The customer and affiliate owner fields get the default owners of the KU and BE tables.
		cols.Add(New clRowData.clFieldData("20710", xtbl.KU.Table.DefaultOwner()))
		cols.Add(New clRowData.clFieldData("20750", xtbl.BE.Table.DefaultOwner()))

		Return cols

	End Function

	''' <summary>
	''' Uses the same reverse alias lookup as field 20999, so 20003 and 20999 always agree. A
	''' product with no alias is returned unchanged.
	''' </summary>
	Protected Overrides Function GetOwner(ByVal oSettings As clOpenDataSettings, Optional ByVal riTarget As clRowIdentifier = Nothing) As String

		If oSettings.ProductExportAliases.ContainsValue(Product) Then
			Return oSettings.ProductExportAliases.GetKeyByValue(Product)
		Else
			Return Product
		End If

	End Function

	Protected Overrides Sub ImportSubObjectsBefore(ByVal oSettings As clOpenDataSettings, strOpendataUser As String, Optional ByVal riTarget As clRowIdentifier = Nothing)

		Dim strOwner As String = GetOwner(oSettings)

		' Both rights must pass: first a general check with an empty scope, then an explicit
		' enAllow for this product's owner. Any other state rejects the import.
		If oSettings.CheckProductForImport Then

			If Not mdGlobals.RightsManager.CheckRight("RightOpenDataAllowProducts", "") Then
				Throw New mdEService.clOpenDataExternalException("NO OPENDATAIMPORTRIGTH FOR PRODUCT")
			End If

			If mdGlobals.RightsManager.GetRight("RightOpenDataAllowProducts", strOwner) <> clRightsManagement.enRightsState.enAllow Then
				Throw New mdEService.clOpenDataExternalException($"Import for product {Product} is not allowed.")
			End If

		End If

		' CheckUniqueID returning True means no row with this identifier exists yet, so it is read
		' here as "product missing".
		If oSettings.DataBlock.GetDataEngine.CheckUniqueID(New clRowIdentifier(strOwner, strOwner, "21")) Then
			Throw New mdEService.clOpenDataExternalException($"PRODUCT {Product} DOES NOT EXIST")
		End If

		' The customer is imported before the contract row is written, so SetReferences and
		' ImportSubObjectsAfter can resolve its key.
		Customer.Import(oSettings, strOpendataUser, Nothing)

	End Sub

	Protected Overrides Sub ImportSubObjectsAfter(ByVal oSettings As clOpenDataSettings, strOpendataUser As String, Optional ByVal riTarget As clRowIdentifier = Nothing)

		' The contract is found by Key under the mapped owner. Every child is imported against
		' this identifier.
		Dim riContract As clRowIdentifier = GetIdentifierForOpenDataReference(oSettings, Key, "20", GetOwner(oSettings))

		If Not mColEvents Is Nothing Then
			For Each oEvent In mColEvents
				oEvent.Import(oSettings, strOpendataUser, riContract)
			Next
		End If

		If Not mColProperties Is Nothing Then
			For Each oProperty In mColProperties
				oProperty.Import(oSettings, strOpendataUser, riContract)
			Next
		End If

		If Not mColCustomObjects Is Nothing Then
			For Each oCustomObject In mColCustomObjects
				oCustomObject.Import(oSettings, strOpendataUser, riContract)
			Next
		End If

		Dim riCustomer As clRowIdentifier = GetIdentifierForOpenDataReference(oSettings, Customer.Key, "10", xtbl.KU.Table.DefaultOwner())

		' A table "80" row keyed by the customer key and the product owner is created only when it
		' does not exist yet, with 80710 set to the current settings UID.
		Dim riCustomerBE As New clRowIdentifier(riCustomer.Key, GetOwner(oSettings), "80")
		If oSettings.DataBlock.GetDataEngine.CheckUniqueID(riCustomerBE) Then
			Dim oRowCustomerBE As New clRowData(riCustomerBE)
			oRowCustomerBE.SetFieldData("80710", mdGlobals.Settings.UID, False)
			oRowCustomerBE.Status = clRowData.enRowStatus.enPreparedForAdding
			oRowCustomerBE.Save(oSettings.DataBlock, Nothing, Nothing)
		End If

		Customer.Person.ImportUsages(oSettings, strOpendataUser, riContract)

	End Sub

	Protected Overrides Sub SetReferences(ByVal oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional ByVal riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)

		' Links the contract row to the customer by writing the customer's key, resolved in table
		' "10" under the KU default owner, into 20610.
		oRow.SetFieldData("20610", GetIdentifierForOpenDataReference(oSettings, Customer.Key, "10", xtbl.KU.Table.DefaultOwner()).Key, False)

	End Sub

End Class
