' Row object for table "5D" care agreements, linking a carer key in BeNr with a customer key in
' MgNr. It maps the agreement's dates, lock flag and options through FieldID. GetCareAgreement
' runs the query from GetCareAgreementQuery and wraps the first row returned, or returns Nothing
' when no row comes back. The query selects agreements that are unlocked, in force on the
' reference date and backed by customer consent.
Imports eAgentur.mimevel

Public Class clCareAgreement
	Inherits clRowObjectsBase

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "5D"
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
		MyBase.New(oDataBlock, oDataBlock.QueryRow(oRI, False))
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Overrides Sub SetDefaults()
		SetField("5D999", xtbl.SC.Table.DefaultOwner)
	End Sub

#Region "Properties"
	<FieldID("5D610")>
	Public Property MgNr As String

	<FieldID("5D650")>
	Public Property BeNr As String

	<FieldID("5D800")>
	Public Property AgreementStart As Date?

	<FieldID("5D801")>
	Public Property AgreementEnd As Date?

	<FieldID("5D802")>
	Public Property Locked As Boolean?

	<FieldID("5D803")>
	Public Property CustomerConsent As Date?

	<FieldID("5D804")>
	Public Property Options As Integer?

#End Region

	<Flags>
	Public Enum enOptions
		ForeignInbox = 0
	End Enum

	Public Shared Function GetCareAgreement(oDataBlock As clDataBlock, riCarer As clRowIdentifier, riCustomer As clRowIdentifier, Optional dStichtag As Date? = Nothing) As clCareAgreement
		Dim query = GetCareAgreementQuery(riCarer:=riCarer, riCustomer:=riCustomer, dStichtag:=dStichtag)
		Dim row = oDataBlock.DataEngine.GetRowDataFromQuery(query)
		If row IsNot Nothing Then
			Return New clCareAgreement(oDataBlock, row)
		Else
			Return Nothing
		End If

	End Function

	Friend Shared Function GetCareAgreementQuery(riCarer As clRowIdentifier, riCustomer As clRowIdentifier, Optional dStichtag As Date? = Nothing) As clSQLQueryNew
		' Without a reference date the current moment is used, including its time of day.
		If Not dStichtag.HasValue Then dStichtag = Date.Now

		Dim query = New clSQLQueryNew(xtbl.SC.Table, enSqlFlags.None)
		query.Where.AddSimplePart("5D650", riCarer.Key)
		query.Where.AddSimplePart("5D610", riCustomer.Key)
		query.Where.AddSimplePart("5D999", mdGlobals.Settings.UID)

		' An unset lock counts as unlocked.
		query.Where.AddSimplePart("5D802", False, enClause_Operator.Clause_EqualOrNull)
		' Start and end are compared with the date part only, and an unset bound is open. For a
		' reference of 2 May, agreements starting 2 May or ending 2 May both qualify.
		query.Where.AddSimplePart("5D800", dStichtag.Value.Date, enClause_Operator.Clause_EqualorLessorNull)
		query.Where.AddSimplePart("5D801", dStichtag.Value.Date, enClause_Operator.Clause_EqualorGreaterorNull)
		' Unlike the bounds above, this clause has no OrNull variant. It also compares against the
		' full reference value including time, so with the default Date.Now, consent recorded
		' later today does not match.
		query.Where.AddSimplePart("5D803", dStichtag, enClause_Operator.Clause_EqualorLess)

		Return query

	End Function
End Class
