' Turns a database row from table B0 into a JSON-serializable person record and wraps contact
' persons of a company as nested records. SetSpecialFields fills values that need more than a
' one-to-one field copy: phone arrays, nationalities, the PEP flag, company data and the email
' choice. SetObjects then collects related records into the private lists behind the array
' properties: one identification, the company's contacts as sub-persons, a KYC custom field, and
' bank accounts. The ExportedPersons map in the settings' MetaInfo is shared state. It records,
' per target, which contacts were already added so that none is added twice. clVellezoSubPerson
' pairs a mapped role code with a clVellezoPerson built from the contact's own row.
Imports System.Runtime.Serialization
Imports System.Web
Imports eAgentur.Fields
Imports garveLin.mdFieldmap
Imports eAgentur.mdGlobals
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class clVellezoPerson
	Inherits clOpenDataObject

	''' <summary>Personengroup</summary>
	<JsonProperty("type"), FieldID("B0891")> Public Property Type As Integer

	''' <summary>ist bei einer Person geschäftlich</summary>
	<JsonProperty("professionell")> Public Property Professionell As String

	<JsonProperty("preCheckPep")> Public Property PreCheckPep As String

	<JsonProperty("salutation"), FieldID("B0802")> Public Property Salutation As String

	<JsonProperty("title"), FieldID("B0803")> Public Property Title As String

	<JsonProperty("foreName"), FieldID("B0804")> Public Property Forename As String

	<JsonProperty("surName"), FieldID("B0805")> Public Property Surname As String

	<JsonProperty("street"), FieldID("B0807")> Public Property Street As String

	<JsonProperty("zip"), FieldID("B0809")> Public Property Zip As String

	<JsonProperty("city"), FieldID("B0810")> Public Property City As String

	<JsonProperty("country"), FieldID("B0808")> Public Property Country As String

	''' <summary>
	''' Json.NET's Ignore setting and EmitDefaultValue False drop an unset date (the Date default)
	''' from the output instead of writing it; present dates go through clOpenDataDateConverter.
	''' </summary>
	<JsonProperty("birthDate", DefaultValueHandling:=DefaultValueHandling.Ignore), FieldID("B0833"), JsonConverter(GetType(clOpenDataDateConverter))> <DataMember(EmitDefaultValue:=False)> Public Property BirthDate As Date

	<JsonProperty("birthPlace"), FieldID("B0834")> Public Property BirthPlace As String

	<JsonProperty("birthCountry"), FieldID("B0835")> Public Property Birthcountry As String

	<JsonProperty("nationality")> Public Property Nationality As String

	''' <summary>
	''' Stays Nothing unless B0608 lists more than one nationality separated by commas.
	''' </summary>
	<JsonProperty("furtherNationalities")> Public Property Furthernationalities() As String()

	<JsonProperty("phonepriv")> Public Property PhonePriv() As String()

	<JsonProperty("webpriv"), FieldID("B0825")> Public Property WebPriv As String

	<JsonProperty("email")> Public Property Email As String

	<JsonProperty("mobile"), FieldID("B0824")> Public Property Mobile As String

	<JsonProperty("phone")> Public Property Phone() As String()

	<JsonProperty("web"), FieldID("B0826")> Public Property Web As String

	<JsonProperty("companyname")> Public Property Company As String

	<JsonProperty("foundingDate", DefaultValueHandling:=DefaultValueHandling.Ignore), JsonConverter(GetType(clOpenDataDateConverter))> <DataMember(EmitDefaultValue:=False)> Public Property FoundingDate As Date

	<JsonProperty("registryNumber")> Public Property RegistryNumber As String

	<JsonProperty("registryCourt")> Public Property RegistryCourt As String

	<JsonProperty("taxId")> Public Property TaxId As String

	<JsonProperty("legalForm")> Public Property LegalForm As String

	<JsonProperty("companyName")> Public Property CompanyName As String

	''' <summary>
	''' The getter returns a new array copied from the backing list, or Nothing if the list was
	''' never created. The setter empties the list and refills it, so assigning Nothing leaves an
	''' empty list and later reads return an empty array rather than Nothing.
	''' </summary>
	<JsonProperty("bankAccounts")> Public Property Bankaccounts() As clVellezoBankAccount()
		Get
			Return mColBankAccounts?.ToArray()
		End Get
		Set(value As clVellezoBankAccount())
			If mColBankAccounts Is Nothing Then
				mColBankAccounts = New List(Of clVellezoBankAccount)
			End If
			mColBankAccounts.Clear()
			If value IsNot Nothing Then
				mColBankAccounts.AddRange(value)
			End If
		End Set
	End Property

	<JsonProperty("identifications")> Public Property Identifications() As clVellezoIdentification()
		Get
			Return mColIdentifications?.ToArray()
		End Get
		Set(value As clVellezoIdentification())
			If mColIdentifications Is Nothing Then
				mColIdentifications = New List(Of clVellezoIdentification)
			End If
			mColIdentifications.Clear()
			If value IsNot Nothing Then
				mColIdentifications.AddRange(value)
			End If
		End Set
	End Property

	<JsonProperty("subPersons")> Public Property SubPersons() As clVellezoSubPerson()
		Get
			Return mColSubpersons?.ToArray()
		End Get
		Set(value As clVellezoSubPerson())
			If mColSubpersons Is Nothing Then
				mColSubpersons = New List(Of clVellezoSubPerson)
			End If
			mColSubpersons.Clear()
			If value IsNot Nothing Then
				mColSubpersons.AddRange(value)
			End If
		End Set
	End Property

	''' <summary>
	''' Overridden only to give the base property the JSON name customfields.
	''' </summary>
	<JsonProperty("customfields")> Public Overrides Property CustomFields() As clCustomField()
		Get
			Return MyBase.CustomFields
		End Get
		Set(value() As clCustomField)
			MyBase.CustomFields = value
		End Set
	End Property

	''' <summary>
	''' JsonIgnore keeps the base class's MimevelFields out of the serialized person.
	''' </summary>
	<JsonIgnore> Public Overrides Property MimevelFields() As clMimevelField()
		Get
			Return MyBase.MimevelFields
		End Get
		Set(value() As clMimevelField)
			MyBase.MimevelFields = value
		End Set
	End Property

	''' <summary>
	''' Backing lists for the array properties; SetObjects fills them.
	''' </summary>
	Private mColBankAccounts As List(Of clVellezoBankAccount)
	Private mColIdentifications As List(Of clVellezoIdentification)
	Private mColSubpersons As List(Of clVellezoSubPerson)

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "B0"
		End Get
	End Property

	''' <summary>
	''' Translates a link role code into the role sent in the output: 60 and 61 pass through, 86
	''' becomes 10 and 82 becomes 70. The only caller first checks IsVellezoCompanyRolesType, so the
	''' fallback of 0 is not reached from SetObjects.
	''' </summary>
	Private Shared Function MapCompanyRolesType(nType As Integer) As Integer
		Select Case nType
			Case 60
				Return 60
			Case 61
				Return 61
			Case 86
				Return 10
			Case 82
				Return 70
			Case Else
				Return 0
		End Select

	End Function

	''' <summary>
	''' Must name the same four codes that MapCompanyRolesType translates; keep both in step when
	''' adding a role.
	''' </summary>
	Private Shared Function IsVellezoCompanyRolesType(nType As Integer) As Boolean
		Return nType.IsAnyOf(60, 61, 86, 82)
	End Function

	''' <summary>
	''' Parameterless constructor lets Json.NET create instances when deserializing; all properties
	''' keep their defaults.
	''' </summary>
	Public Sub New()

	End Sub

	Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
		MyBase.New(oSettings, oRow)
	End Sub

	''' <summary>
	''' Phone fields B0815 and B0816 go to the private list and B0817 and B0818 to the business
	''' list, in that order. Missing or empty fields are skipped, so the arrays end up empty rather
	''' than Nothing.
	''' </summary>
	Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
		' Telephone
		Dim colPhonePriv As New List(Of String)
		Dim colPhoneComp As New List(Of String)

		If oRow.ContainsField("B0815") Then
			If Not oRow.FieldData("B0815").Empty Then colPhonePriv.Add(oRow.FieldData("B0815").ValueString)
		End If

		If oRow.ContainsField("B0816") Then
			If Not oRow.FieldData("B0816").Empty Then colPhonePriv.Add(oRow.FieldData("B0816").ValueString)
		End If

		If oRow.ContainsField("B0817") Then
			If Not oRow.FieldData("B0817").Empty Then colPhoneComp.Add(oRow.FieldData("B0817").ValueString)
		End If

		If oRow.ContainsField("B0818") Then
			If Not oRow.FieldData("B0818").Empty Then colPhoneComp.Add(oRow.FieldData("B0818").ValueString)
		End If

		' Nationality
		If oRow.ContainsField("B0608") Then
			If Not oRow.FieldData("B0608").Empty Then
				Dim sStaatsbuerschaften As String = oRow.FieldData("B0608").ValueString
				' The first comma-separated entry becomes Nationality and the rest become
				' Furthernationalities, so "A,B,C" gives "A" and {"B","C"}; a value without a
				' comma sets only Nationality.
				If sStaatsbuerschaften.Contains(","c) Then
					Me.Nationality = sStaatsbuerschaften.Split(","c)(0)
					Me.Furthernationalities = sStaatsbuerschaften.Substring(sStaatsbuerschaften.IndexOf(","c) + 1).Split(","c)
				Else
					Me.Nationality = sStaatsbuerschaften
				End If
			End If
		End If

		' Set fields
		Me.PhonePriv = colPhonePriv.ToArray()
		Me.Phone = colPhoneComp.ToArray()

		' PreCheckPep is the string "False" only when B0839 is exactly "keine"; any other value,
		' including an empty one, gives "True".
		If oRow.FieldData("B0839").ValueString = "keine" Then
			Me.PreCheckPep = "False"
		Else
			Me.PreCheckPep = "True"
		End If

		' For group 1 the company fields are copied and the email prefers B0822, falling back to
		' B0821. Other groups reverse that preference and leave the company fields unset, so
		' FoundingDate is omitted from the JSON.
		If oRow.FieldData("B0891").ValueInteger = 1 Then
			Me.Company = oRow.FieldData("B0870").ValueString
			Me.FoundingDate = oRow.FieldData("B0873").ValueDate
			Me.RegistryNumber = oRow.FieldData("B0874").ValueString
			Me.RegistryCourt = oRow.FieldData("B0875").ValueString
			Me.TaxId = oRow.FieldData("B0831").ValueString
			Me.LegalForm = oRow.FieldData("B0876").ValueString
			Me.Email = IIf(oRow.FieldData("B0822").Empty, oRow.FieldData("B0821").ValueString, oRow.FieldData("B0822").ValueString)
		Else
			Me.Email = IIf(oRow.FieldData("B0821").Empty, oRow.FieldData("B0822").ValueString, oRow.FieldData("B0821").ValueString)
		End If
	End Sub

	''' <summary>
	''' The ExportedPersons entry for the target is created here because the contact loop below
	''' reads and extends it for every candidate contact.
	''' </summary>
	Protected Overrides Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
		MyBase.SetObjects(oSettings, oTarget)
		If Not oSettings.MetaInfo.ExportedPersons.ContainsKey(oTarget) Then
			oSettings.MetaInfo.ExportedPersons.Add(oTarget, New List(Of clRowIdentifier))
		End If

		' Cleared first so that running this again replaces the identification instead of
		' appending to it.
		If mColIdentifications Is Nothing Then mColIdentifications = New List(Of clVellezoIdentification)
		mColIdentifications.Clear()

		If Not oSettings.ExcludeFields.Contains("B3000") Then
			' The query selects LE rows joined with AD for the target and keeps only the row whose
			' B3809 equals the GROUPFUNC_DOMMax value of B3809 over the target's LE rows.
			' MaxRecords caps the result at one record, so the list gets at most one
			' identification.
			Dim qStaff As New clSQLQueryNew(xtbl.LE.Table, enSqlFlags.None)
			qStaff.Fields.AddRange(xtbl.LE.Table.Fields)
			qStaff.From.AddTable(xtbl.AD.Table, mdPublicEnums.JOIN_TYPE.FULL_JOIN)
			qStaff.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))

			Dim qFields As New clSQLQueryNew(enSqlFlags.None)
			qFields.From.Table = xtbl.LE.Table
			qFields.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B3809", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, ""))

			qFields.Where.AddJoinPart(oTarget, xtbl.LE.Table)
			qStaff.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap("B3809").GetSQL(), "(" & qFields.GetSQL() & ")", mdPublicEnums.enClause_Operator.Clause_Equals))
			qStaff.MaxRecords = 1

			For Each rStaff As clRowData In qStaff.GetRowDataList(oSettings.DataBlock)
				' Rows that fail CheckRowForRequiredFields are dropped without notice.
				If CheckRowForRequiredFields(rStaff, oSettings.MetaInfo) Then
					mColIdentifications.Add(New clVellezoIdentification(oSettings, rStaff))
				End If
			Next
		End If

		Dim kycProvider As String = Nothing
		' The first Vellezo web setting that belongs to this export setting and has a non-empty
		' KYC-Provider wins.
		For Each oTestSetting As clSettings.clWebSetting In clSettings.clWebSettings.GetWebSettingsOfCategory("Vellezo").Where(Function(setting) mdTypes.MakeText(setting.GetSetting("OpenDataSettingName")).Equals(oSettings.SettingName))
			If mdTools.IsNotEmpty(oTestSetting.GetSetting("KYC-Provider")) Then
				kycProvider = oTestSetting.GetSetting("KYC-Provider")
				Exit For
			End If
		Next

		' The group code is read from the freshly queried target row, not from this object's Type
		' property.
		Dim rMain As clRowData = oSettings.DataBlock.QueryRow(oTarget)

		If rMain.FieldData("B0891").ValueInteger = 1 Then 'Firma, dann alle Ansprechspartner als subPersons aufnehmen
			If mColSubpersons Is Nothing Then
				mColSubpersons = New List(Of clVellezoSubPerson)
			End If

			' Candidate link rows are AD rows whose B06B0 holds the target's key and whose B0999
			' holds the target's owner.
			Dim qSubPersons As New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
			qSubPersons.Where.AddSimplePart("B06B0", oTarget.Key)
			qSubPersons.Where.AddSimplePart("B0999", oTarget.Owner)

			For Each rRow As clRowData In qSubPersons.GetRowDataList(oSettings.DataBlock)
				If CheckRowForRequiredFields(rRow, oSettings.MetaInfo) Then
					Dim nRole As Integer = rRow.FieldData("B0891").ValueInteger

					If IsVellezoCompanyRolesType(nRole) Then
						' B0895 of the link row holds the key of the contact's own AD row, which
						' is loaded to build the sub-person.
						Dim rAnsprechpartner As clRowData = oSettings.DataBlock.QueryRow(New clRowIdentifier(rRow.FieldData("B0895").ValueString, xtbl.AD.Table))

						' A contact linked to the same company several times is added only once,
						' with the role of the first link row read.
						If IsOpenDataMainPerson(rAnsprechpartner.FieldData("B0891").ValueInteger) AndAlso Not oSettings.MetaInfo.ExportedPersons(oTarget).Contains(rAnsprechpartner.Identifier) Then
							oSettings.MetaInfo.ExportedPersons(oTarget).Add(rAnsprechpartner.Identifier)
							Dim subPerson As New clVellezoSubPerson(oSettings, MapCompanyRolesType(nRole), rAnsprechpartner)

							' Only contacts linked with role 86 (sent as 10) get the KYC field,
							' and it replaces any custom fields their record already had.
							If nRole = 86 AndAlso mdTools.IsNotEmpty(kycProvider) Then
								subPerson.Person.CustomFields = {New clCustomField("KYC", kycProvider)}
							End If
							mColSubpersons.Add(subPerson)
						End If

					End If
				End If
			Next
		ElseIf rMain.FieldData("B0891").ValueInteger = 0 AndAlso mdTools.IsNotEmpty(kycProvider) Then
			CustomFields = {New clCustomField("KYC", kycProvider)}
		End If

		' The bank account list is replaced as a whole by the result of GetBankAccountsForTarget.
		mColBankAccounts = clVellezoBankAccount.GetBankAccountsForTarget(oSettings, oTarget)
	End Sub

End Class

''' <summary>
''' Serialized as a role code plus a nested person object.
''' </summary>
Public Class clVellezoSubPerson
	<JsonProperty("role")> Public Property Role As Integer

	<JsonProperty("person")> Public Property Person As clVellezoPerson

	Public Sub New()

	End Sub

	''' <summary>
	''' nType is expected to be the already mapped role; the contact row is handed to the full
	''' person constructor.
	''' </summary>
	Public Sub New(oSettings As clOpenDataSettings, nType As Integer, oSubPersonMainRow As clRowData)
		Me.Role = nType
		Me.Person = New clVellezoPerson(oSettings, oSubPersonMainRow)
	End Sub
End Class
