' Row object for table "L0" real estate assets, mapping fields to properties through FieldID, plus
' rent-cap rows kept in the DF table. The mandator constructor first finds the asset ID via
' GetAssetIDByMandatorID and then loads that row. Address comes from the owning mandator's
' address. GetRentCap uses that address's country and postcode to query rent caps, and
' CreateNewRentCap writes rows in the same H2804/H2805 layout the query filters on.
Imports System.Xml.Serialization
Imports eAgentur.mimevel

Public Class clAssetImmo
	Inherits clRowObjectsBase

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "L0"
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, rdRow As clRowData)
		MyBase.New(oDataBlock, rdRow)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, strMandatorID As String)
		' The row identifier pairs the first L0000 found for this mandator with the mandator ID as
		' owner.
		MyBase.New(oDataBlock, oDataBlock.GetRow(New clRowIdentifier(GetAssetIDByMandatorID(oDataBlock, strMandatorID), strMandatorID, xtbl.IA.Table), False, False))
	End Sub

#Region "Properties"

	<FieldID("L0000")>
	Public Property ID As String

	<FieldID("L0999")>
	Public Property MandatorID As String

	<FieldID("L06L0")>
	Public Property ImmoAssetID As String

	<FieldID("L0800")>
	Public Property Projectname As String
	<FieldID("L0801")>
	Public Property Type As String

	<FieldID("L0802")>
	Public Property SubType As String

	<FieldID("L0809")>
	Public Property Area As Double

#End Region

	Public ReadOnly Property Mandator As clMandator
		Get
			' Each access builds a fresh clMandator, so every Address call constructs a mandator
			' and an address again.
			Return New clMandator(DataBlock, Owner)
		End Get
	End Property

	Public ReadOnly Property Address As clAddress
		Get
			Return New clAddress(DataBlock, Mandator.Address)
		End Get
	End Property

	Public Shared Function GetAssetIDByMandatorID(oDataBlock As clDataBlock, strMandatorID As String) As String
		Return mdTypes.MakeText(clDataEngine.GetDom_int(oDataBlock, "L0000", enDOMFunction.DOMFirst, Nothing, "L0999," & strMandatorID, Nothing, True))
	End Function

	Public Function GetRentCap(Optional dDueDate As Date? = Nothing) As clRowData
		' First() throws when no rent cap matches the address and date. Otherwise it returns the
		' entry sorted first by the descending valid-from.
		Return GetRentCaps(DataBlock, Address.Land, Address.PLZ, dDueDate).First()
	End Function

	Public Shared Function GetRentCaps(oDataBlock As clDataBlock, strCountryCode As String, strPostCode As String, Optional dDueDate As Date? = Nothing) As List(Of clRowData)
		' A missing or invalid due date falls back to today.
		If Not IsValidDate(dDueDate) Then dDueDate = Date.Today

		Dim sql = New clSQLQueryNew(xtbl.DF.Table, enSqlFlags.None)
		sql.Where.AddSimplePart("H2805", strPostCode)
		sql.Where.AddSimplePart("H2804", "rentcap_" & strCountryCode)
		' Keeps caps valid from the due date or earlier, or without a valid-from date. The
		' descending sort on the same field puts the most recent start date first.
		sql.Where.AddSimplePart("H2803", dDueDate, enClause_Operator.Clause_EqualorLessorNull)

		sql.Sort.Add("H2803", False)
		Return sql.GetRowDataList(oDataBlock)
	End Function

	Public Shared Function CreateNewRentCap(strCountryCode As String, strPostCode As String, dValidFrom As Date, nRentCap As Double) As clRowData
		' Works in its own new data block, not the caller's, and saves there.
		Dim oDataBlock = clDataEngine.GetNewDataBlock("clAssetImmo:CreateNewRentCap")
		Dim rd = clRowData.GetRowForAddNew(oDataBlock, eAgentur.xtbl.DF.Table)
		rd.SetFieldData("H2803", dValidFrom, False)
		rd.SetFieldData("H2801", "%", False)
		rd.SetFieldData("H2805", strPostCode, False)
		rd.SetFieldData("H2802", nRentCap, False)
		rd.SetFieldData("H2804", "rentcap_" & strCountryCode, False)
		' The key combines country and postcode, so "DE" and "10115" give "rentcap_DE_10115".
		' H2804 holds "rentcap_DE", which is the value GetRentCaps filters on.
		rd.SetFieldData("H2800", "rentcap_" & strCountryCode & "_" & strPostCode, False)
		rd.Save(oDataBlock)
		Return rd
	End Function
End Class
