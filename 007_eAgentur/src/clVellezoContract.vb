' Turns a row of table "20" into a contract object that serializes to JSON and XML, with its
' customer and events nested inside. The overrides here fill the contract-specific parts.
' SetSpecialFields derives Product and Origin from the row, and SetObjects loads the customer and
' events only when FillSubData is set. GetOwner turns Product back into an owner through the same
' ProductExportAliases map that SetSpecialFields used.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.Xml.Serialization

<Serializable>
<XmlType(TypeName:="contract")>
Public Class clVellezoContract
    Inherits clOpenDataObject
    Public Sub New()

    End Sub
    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "20"
        End Get
    End Property
    <JsonProperty("product")>
    Public Property Product As String

    <JsonProperty("origin")>
    Public Property Origin As String

    <JsonProperty("agio")>
    <FieldID("20809")>
    Public Property Agio As Double
    <JsonProperty("agioDiscountAf")>
    <FieldID("20833")>
    Public Property AgioDiscountaf As Double

    <JsonProperty("share")>
    <FieldID("20006")>
    Public Property Share As Double

    ''' <summary>
    ''' Omitted from JSON while left at Date.MinValue, the default for Date, so an unset signing
    ''' date is not written.
    ''' </summary>
    <JsonProperty("signed", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <JsonConverter(GetType(clOpenDataDateConverter))>
    <FieldID("20021")>
    Public Property Signed As Date

    <JsonProperty("units")>
    <FieldID("20810")>
    <DataMember(EmitDefaultValue:=False)>
    <DefaultValue(0.0)>
    Public Property Units As Double

    <JsonProperty("interestRate")>
    <FieldID("20817")>
    Public Property Interestrate As Double

    <JsonProperty("customer")>
    <XmlElement(ElementName:="customer")>
    Public Property Customer As clVellezoCustomer

    ''' <summary>
    ''' Stays Nothing until the setter or SetObjects creates it, so an unfilled contract returns
    ''' Nothing for Events rather than an empty array.
    ''' </summary>
    Private mColEvents As List(Of clVellezoEvent)
    <JsonProperty("events")>
    <XmlElement(ElementName:="event")>
    Public Property Events As clVellezoEvent()
        Get
            Return mColEvents?.ToArray
        End Get
        Set(value As clVellezoEvent())
            If (mColEvents Is Nothing) Then mColEvents = New List(Of clVellezoEvent)
            mColEvents.Clear()
            If (value IsNot Nothing) Then
                mColEvents.AddRange(value)
            End If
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
    <JsonIgnore>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    Protected Overrides Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        MyBase.SetObjects(oSettings, oTarget)

        ' Without FillSubData only the contract's own fields are set, and Customer and Events are
        ' not touched here.
        If (oSettings IsNot Nothing AndAlso oSettings.FillSubData = True) Then
            Dim sql As New clSQLQueryNew(xtbl.KU.Table, enSqlFlags.None)
            sql.Fields.AddRange(xtbl.KU.Table.Fields)
            sql.From.AddTable(xtbl.VT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            sql.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            Dim oCustomer = sql.GetFirstRowData(oSettings.DataBlock)

            Customer = New clVellezoCustomer(oSettings, oCustomer)

            ' The property is read with Date.MinValue as fallback. A non-empty result replaces
            ' each survey's custom fields with a single ForceMissedKnowledge entry.
            Dim strForceMissedKnowledge = clProperty.GetPropertyValue(oSettings.DataBlock, oTarget, "ExperienceNegativeAccept", Date.MinValue)
            If (Not String.IsNullOrEmpty(strForceMissedKnowledge)) Then
                If (Customer?.Investmentsurvey IsNot Nothing) Then
                    For Each oInvestment In Customer.Investmentsurvey
                        oInvestment.CustomFields = {New clCustomField("ForceMissedKnowledge", strForceMissedKnowledge)}
                    Next
                End If

            End If

            ' Events are appended to what the list already holds, so a second run on the same
            ' object adds them twice.
            If (mColEvents Is Nothing) Then mColEvents = New List(Of clVellezoEvent)

            ' This reads the global Settings, not oSettings, to choose between the central event
            ' lookup and the direct query below.
            If (Settings.DBProps.UseCentralEvents.Value) Then
                mColEvents.AddRange(clVellezoEvent.GetOpendataEventsForTarget(oSettings, oTarget))
            Else
                If (Not oSettings.ExcludeFields.Contains("70000")) Then
                    Dim sqlEvent As New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
                    sqlEvent.Where.AddSimplePart("70620", oTarget.Key)
                    sqlEvent.Where.AddSimplePart("70999", oTarget.Owner)
                    sqlEvent.Where.AddSimplePart("70801", False)
                    ' An empty AllowedDocuments array puts no limit on "70809".
                    If (oSettings.AllowedDocuments.Length > 0) Then
                        sqlEvent.Where.Parts.Add(New clSQLQueryNew.clConditionIn("70809", oSettings.AllowedDocuments))
                    End If

                    For Each drEvent In sqlEvent.GetRowDataList(oSettings.DataBlock)
                        ' Rows failing the required-field check are dropped. A row with "70007"
                        ' filled is kept only if that value ends, case-insensitively, with one of
                        ' AllowedFileExtensions.
                        If (CheckRowForRequiredFields(drEvent, oSettings.MetaInfo, Nothing)) Then
                            If (Not drEvent.FieldData("70007", Nothing).Empty) Then
                                If (Not drEvent.FieldData("70007", Nothing).ValueString.EndsWithAnyOfCI(oSettings.AllowedFileExtensions)) Then Continue For
                            End If
                            mColEvents.Add(New clVellezoEvent(oSettings, drEvent))
                        End If
                    Next
                End If
            End If

        End If
    End Sub

    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        ' When oSettings is Nothing or has no alias for the owner, Product is the plain owner.
        If (oSettings IsNot Nothing AndAlso oSettings.ProductExportAliases.ContainsKey(oRow.Owner)) Then
            Me.Product = oSettings.ProductExportAliases(oRow.Owner)
        Else
            Me.Product = oRow.Owner
        End If
        ' Origin is "V" only when "20850" is filled and "20852" holds an integer equal to enPayed.
        ' An empty "20850" or a null or other "20852" value gives "P".
        If (Not oRow.FieldData("20850", Nothing).Empty) Then

            If (oRow.FieldData("20852", Nothing).ValueIntegerNullable.HasValue) Then
                If (oRow.FieldData("20852", Nothing).ValueInteger = MakeInt(clUebertragung.enTransferPayType.enPayed)) Then
                    Me.Origin = "V"

                Else

                    Me.Origin = "P"
                End If
            Else
                Me.Origin = "P"
            End If
        Else
            Me.Origin = "P"
        End If
    End Sub

    ''' <summary>
    ''' If aliases map owner "A" to "X", Product "X" yields "A". A Product not among the values is
    ''' returned as is.
    ''' </summary>
    Protected Overrides Function GetOwner(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As String
        If (oSettings.ProductExportAliases.ContainsValue(Me.Product)) Then
            Return oSettings.ProductExportAliases.GetKeyByValue(Me.Product)
        Else
            Return Me.Product
        End If
    End Function
End Class
