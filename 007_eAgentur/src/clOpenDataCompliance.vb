' Maps one compliance record between the row and field format of a data block and a JSON/XML
' object with customer or contract keys, a product, a date and three groups of proved controls.
' SetSpecialFields reads a row into this object, and GetSpecialFields turns the object back into a
' list of field values. Each control group is stored in the row as one integer field. Each flag in
' that integer stands for one member of the matching nested enum. On export the flags become
' arrays of clControllDetail entries inside clCustomerControll, clContractControll or
' clInvestmentSurveyControll. On import the arrays are folded back into the integers.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

<Serializable>
<XmlType(TypeName:="compliance")>
Public Class clOpenDataCompliance
    Inherits clOpenDataObject

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub


    ''' <summary>
    ''' The table identifier this record type reports to the base class. It is a fixed value and is
    ''' not read from settings.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "14"
        End Get
    End Property

    ''' <summary>
    ''' CustomerKey, ContractKey, Product and Date carry no FieldID. They are filled only by
    ''' SetSpecialFields and written only by GetSpecialFields.
    ''' </summary>
    <JsonProperty("customerkey")>
    <XmlElement(ElementName:="customerkey")>
    Public Property CustomerKey As String
    <JsonProperty("contractkey")>
    <XmlElement(ElementName:="contractkey")>
    Public Property ContractKey As String
    <JsonProperty("product")>
    <XmlElement(ElementName:="product")>
    Public Property Product As String
    ''' <summary>
    ''' DataType "date" makes the XML serializer write only the date part, with no time.
    ''' </summary>
    <JsonProperty("date")>
    <XmlElement(ElementName:="date", DataType:="date")>
    Public Property [Date] As Date
    ''' <summary>
    ''' Status, Processingstep and Comment are tagged with FieldID. They do not appear in either
    ''' special-field method.
    ''' </summary>
    <JsonProperty("status")>
    <XmlElement(ElementName:="status")>
    <FieldID("14801")>
    Public Property Status As Integer
    <JsonProperty("processingstep")>
    <XmlElement(ElementName:="processingstep")>
    <FieldID("14802")>
    Public Property Processingstep As Integer

    <JsonProperty("comment")>
    <XmlElement(ElementName:="comment")>
    <FieldID("14803")>
    Public Property Comment As String

    ''' <summary>
    ''' Each group stays Nothing unless at least one flag of its field was set when the row was
    ''' read.
    ''' </summary>
    <JsonProperty("customercontroll")>
    <XmlElement(ElementName:="customercontroll")>
    Public Property CustomerControlls As clCustomerControll
    <JsonProperty("contractcontroll")>
    <XmlElement(ElementName:="contractcontroll")>
    Public Property ContractControlls As clContractControll
    <JsonProperty("investmentsurveycontroll")>
    <XmlElement(ElementName:="investmentsurveycontroll")>
    Public Property InvestmentsurveyControlls As clInvestmentSurveyControll


    ''' <summary>
    ''' This record exposes no such fields. The getter always returns Nothing, the setter discards
    ''' its value, and both serializers skip the property.
    ''' </summary>
    <XmlIgnore>
    <JsonIgnore>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return Nothing
        End Get
        Set(value As clMimevelField())
        End Set
    End Property

    ''' <summary>
    ''' Overridden only to attach the JSON and XML names. Storage stays in the base class. Because
    ''' the array carries XmlElement, each entry is written as a repeated "customfield" element with
    ''' no wrapper.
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
    ''' No explicit values are given, so members are numbered 0, 1, 2 and so on in declaration
    ''' order. Here enForSureName is 0 and enDifferentbenificialownerinfo is 11. Reordering or
    ''' inserting members changes which stored flag means which control.
    ''' </summary>
    Public Enum enCustomercompliancetype
        <ComponentModel.Description("Vor- und Nachname")>
        enForSureName
        <ComponentModel.Description("Adresse")>
        enAddress
        <ComponentModel.Description("Geburtsdatum")>
        enBirthDate
        <ComponentModel.Description("Vermittlungsvertrag")>
        enConsultancyContract
        <ComponentModel.Description("Kontrolle §23a KWG-Info")>
        enControll23akwg
        <ComponentModel.Description("Kontrolle §31 WPHG Frageb.")>
        enControll31wphg
        <ComponentModel.Description("Identification über PI")>
        enIdentificationpi
        <ComponentModel.Description("Identification PA/RP")>
        enIdentificationparp
        <ComponentModel.Description("Identification Dokumenteg gülitg")>
        enIdentificationdocs
        <ComponentModel.Description("Zeichnung/Käufer wirtsch. Ber.")>
        enBenificialowner
        <ComponentModel.Description("abweichender wirtsch. Ber.")>
        enDifferentbenificialowner
        <ComponentModel.Description("Info über abw. wirtsch. Ber.")>
        enDifferentbenificialownerinfo
    End Enum

    Public Enum enContractcompliancetype
        <ComponentModel.Description("Bezeichnung")>
        enDescription
        <ComponentModel.Description("Kennung")>
        enIdentifier
        <ComponentModel.Description("Zeichnugnssumme")>
        enAmount
    End Enum

    Public Enum enInvestementsurveycompliancetype
        <ComponentModel.Description("angemessen")>
        enAppropiate
        <ComponentModel.Description("unangemessen")>
        enInappropiate
        <ComponentModel.Description("unangemessene Kenntnis")>
        enInappropiateacknowledgement
        <ComponentModel.Description("nicht angegeben")>
        enNotspecified
    End Enum

    ''' <summary>
    ''' Reads the fields that have no FieldID from the row: the date, then either a customer or a
    ''' contract reference, then the three flag fields expanded into detail lists.
    ''' </summary>
    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        ' Field 14800 is read without a ContainsField check, unlike 14610 below.
        If Not oRow.FieldData("14800").Empty Then
            Me.Date = oRow.FieldData("14800").ValueDate
        End If

        ' A non-empty 14610 makes this a customer record. A missing or empty 14610 falls through
        ' to the contract path. That path builds the contract row identifier from 14620, the
        ' product in 14720 and the table "20".
        If oRow.ContainsField("14610") Then
            If Not oRow.FieldData("14610").Empty Then
                Me.CustomerKey = Me.GetRealKey(oSettings, oSettings.DataBlock.GetRow(New clRowIdentifier(oRow.FieldData("14610").ValueString, xtbl.KU.Table), False, False))
            Else
                Me.ContractKey = Me.GetRealKey(oSettings, oSettings.DataBlock.GetRow(New clRowIdentifier(oRow.FieldData("14620").ValueString, oRow.FieldData("14720").ValueString, "20"), False, False))
                Me.Product = oRow.FieldData("14720").ValueString
                ' Product aliases map the internal product name, as the key, to the export name,
                ' as the value. With an entry "A" -> "B", a row product "A" is exported as "B".
                ' Names without an entry pass through unchanged.
                If oSettings.ProductExportAliases.ContainsKey(Me.Product) Then
                    Me.Product = oSettings.ProductExportAliases(Me.Product)
                End If
            End If
        Else
            Me.ContractKey = Me.GetRealKey(oSettings, oSettings.DataBlock.GetRow(New clRowIdentifier(oRow.FieldData("14620").ValueString, oRow.FieldData("14720").ValueString, "20"), False, False))
            Me.Product = oRow.FieldData("14720").ValueString
            If oSettings.ProductExportAliases.ContainsKey(Me.Product) Then
                Me.Product = oSettings.ProductExportAliases(Me.Product)
            End If
        End If

        Dim colCC As New List(Of clControllDetail)
        Dim colCCC As New List(Of clControllDetail)
        Dim colCISC As New List(Of clControllDetail)

        ' Walks every enum member and asks IsBitSet whether that member's integer is flagged in
        ' 14804. Each hit becomes a detail with Proved set to True. Unflagged members produce no
        ' entry, not an entry with Proved set to False.
        For Each vltok As enCustomercompliancetype In [Enum].GetValues(GetType(enCustomercompliancetype)).Cast(Of enCustomercompliancetype)()
            If IsBitSet(oRow.FieldData("14804").ValueInteger, MakeInt(vltok)) Then
                colCC.Add(New clControllDetail(MakeInt(vltok), True))
            End If
        Next

        For Each vltok As enContractcompliancetype In [Enum].GetValues(GetType(enContractcompliancetype)).Cast(Of enContractcompliancetype)()
            If IsBitSet(oRow.FieldData("14805").ValueInteger, MakeInt(vltok)) Then
                colCCC.Add(New clControllDetail(MakeInt(vltok), True))
            End If
        Next

        For Each vltok As enInvestementsurveycompliancetype In [Enum].GetValues(GetType(enInvestementsurveycompliancetype)).Cast(Of enInvestementsurveycompliancetype)()
            If IsBitSet(oRow.FieldData("14806").ValueInteger, MakeInt(vltok)) Then
                colCISC.Add(New clControllDetail(MakeInt(vltok), True))
            End If
        Next

        ' Empty lists leave the group at Nothing, so the serialized output omits it.
        If colCC.Count > 0 Then
            Me.CustomerControlls = New clCustomerControll(colCC.ToArray)
        End If

        If colCCC.Count > 0 Then
            Me.ContractControlls = New clContractControll(colCCC.ToArray)
        End If

        If colCISC.Count > 0 Then
            Me.InvestmentsurveyControlls = New clInvestmentSurveyControll(colCISC.ToArray)
        End If

    End Sub

    ''' <summary>
    ''' The reverse of SetSpecialFields. It starts from the base class fields and appends the three
    ''' flag integers, the product or customer reference and the date.
    ''' </summary>
    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim lstBackValue As List(Of clRowData.clFieldData) = MyBase.GetSpecialFields(oSettings, riTarget)

        Dim nCCValue As Integer = 0
        Dim nCCCValue As Integer = 0
        Dim nCISCValue As Integer = 0

        ' Only details with Proved set to True add their Type to the mask. A detail whose Proved
        ' is False has the same effect as a missing detail.
        If Not Me.CustomerControlls Is Nothing Then

            For Each cckey In Me.CustomerControlls.CustomerControll
                If cckey.Proved Then
                    nCCValue = SetBit(nCCValue, cckey.Type)
                End If
            Next
        End If

        If Not Me.ContractControlls Is Nothing Then
            For Each cckey In Me.ContractControlls.ContractControll
                If cckey.Proved Then
                    nCCCValue = SetBit(nCCCValue, cckey.Type)
                End If
            Next
        End If

        If Not Me.InvestmentsurveyControlls Is Nothing Then

            For Each cckey In Me.InvestmentsurveyControlls.InvestmentsurveyCompliance
                If cckey.Proved Then
                    nCISCValue = SetBit(nCISCValue, cckey.Type)
                End If
            Next
        End If


        ' A mask that ends at 0 is not written at all. The row then gets no 14804 field, instead
        ' of a field holding 0.
        If nCCValue > 0 Then
            lstBackValue.Add(New clRowData.clFieldData("14804", nCCValue))
        End If

        If nCCCValue > 0 Then
            lstBackValue.Add(New clRowData.clFieldData("14805", nCCCValue))
        End If

        If nCISCValue > 0 Then
            lstBackValue.Add(New clRowData.clFieldData("14806", nCISCValue))
        End If

        ' A non-empty Product selects the contract path, which writes 14720 and 14620. Otherwise
        ' only the customer reference 14610 is written, and ContractKey is ignored.
        If IsNotEmpty(Me.Product) Then
            Dim strProd = Me.Product
            ' Undoes the export alias by searching the dictionary values. Continuing the earlier
            ' example, an incoming "B" is stored as "A". A product with no matching value is
            ' written as received.
            If oSettings.ProductExportAliases.ContainsValue(Me.Product) Then
                strProd = oSettings.ProductExportAliases.GetKeyByValue(Me.Product)
            End If

            lstBackValue.Add(New clRowData.clFieldData("14720", strProd))
            lstBackValue.Add(New clRowData.clFieldData("14620", GetIdentifierForOpenDataReference(oSettings, Me.ContractKey, "20", strProd).Key))
        Else
            ' Passes Nothing as the product, since customer references are looked up without one.
            lstBackValue.Add(New clRowData.clFieldData("14610", GetIdentifierForOpenDataReference(oSettings, Me.CustomerKey, "10", Nothing).Key))
        End If

        ' Compares against the default Date value, which an unset Date holds. A record without a
        ' date therefore adds no 14800 field.
        If Not Me.Date = Nothing Then
            lstBackValue.Add(New clRowData.clFieldData("14800", Me.Date))
        End If

        Return lstBackValue
    End Function


    ''' <summary>
    ''' Wrapper that gives the customer control list its own XML type and JSON name. The two sibling
    ''' classes below follow the same pattern.
    ''' </summary>
    <Serializable>
    <XmlType(TypeName:="customercompliance")>
    Public Class clCustomerControll

        Private mColCustomerControll As List(Of clControllDetail)

        ''' <summary>
        ''' The parameterless constructor is required by the XML serializer and used by JSON
        ''' deserialization.
        ''' </summary>
        Public Sub New()

        End Sub


        Public Sub New(arrDetails As clControllDetail())
            Me.CustomerControll = arrDetails
        End Sub

        <JsonProperty("customercompliance")>
        <XmlElement(ElementName:="customercompliance")>
        Public Property CustomerControll As clControllDetail()

            Get

                ' Returns Nothing only if the setter was never called. Otherwise it returns a
                ' fresh array copy, so changing the returned array does not change the stored
                ' list.
                Return mColCustomerControll?.ToArray

            End Get
            Set(value As clControllDetail())
                ' Replaces the contents, never appends. Assigning Nothing leaves an empty list,
                ' and the getter then returns an empty array instead of Nothing.
                If Me.mColCustomerControll Is Nothing Then
                    Me.mColCustomerControll = New List(Of clControllDetail)
                End If
                Me.mColCustomerControll.Clear()
                If Not value Is Nothing Then
                    Me.mColCustomerControll.AddRange(value)
                End If
            End Set
        End Property

    End Class

    <Serializable>
    <XmlType(TypeName:="contractcompliance")>
    Public Class clContractControll

        Private mColContractControll As List(Of clControllDetail)

        Public Sub New()

        End Sub

        Public Sub New(arrDetails As clControllDetail())
            Me.ContractControll = arrDetails
        End Sub

        <JsonProperty("contractcompliance")>
        <XmlElement(ElementName:="contractcompliance")>
        Public Property ContractControll As clControllDetail()

            Get

                Return mColContractControll?.ToArray

            End Get
            Set(value As clControllDetail())
                ' Same replace-on-set behavior as the customer wrapper. Its Type values follow
                ' enContractcompliancetype, 0 to 2.
                If Me.mColContractControll Is Nothing Then
                    Me.mColContractControll = New List(Of clControllDetail)
                End If
                Me.mColContractControll.Clear()
                If Not value Is Nothing Then
                    Me.mColContractControll.AddRange(value)
                End If
            End Set
        End Property


    End Class

    <Serializable>
    <XmlType(TypeName:="investmentsurveycompliance")>
    Public Class clInvestmentSurveyControll

        Private mColInvestmentsurveyControll As List(Of clControllDetail)

        Public Sub New()

        End Sub

        Public Sub New(arrDetails As clControllDetail())
            Me.InvestmentsurveyCompliance = arrDetails
        End Sub

        <JsonProperty("investmentsurveycompliance")>
        <XmlElement(ElementName:="investmentsurveycompliance")>
        Public Property InvestmentsurveyCompliance As clControllDetail()

            Get

                Return mColInvestmentsurveyControll?.ToArray

            End Get
            Set(value As clControllDetail())
                ' Same replace-on-set behavior. Its Type values follow
                ' enInvestementsurveycompliancetype, 0 to 3.
                If Me.mColInvestmentsurveyControll Is Nothing Then
                    Me.mColInvestmentsurveyControll = New List(Of clControllDetail)
                End If
                Me.mColInvestmentsurveyControll.Clear()
                If Not value Is Nothing Then
                    Me.mColInvestmentsurveyControll.AddRange(value)
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One control entry. Type holds the integer of the enum member for its group, and Proved
    ''' decides whether GetSpecialFields flags it.
    ''' </summary>
    <XmlType(TypeName:="compliancedetail")>
    Public Class clControllDetail

        Public Sub New()

        End Sub

        ''' <summary>
        ''' SetSpecialFields uses this constructor with the value from MakeInt and True.
        ''' </summary>
        Public Sub New(nType As Integer, bProved As Boolean)
            Me.Type = nType
            Me.Proved = bProved
        End Sub

        <JsonProperty("type")>
        <XmlElement(ElementName:="type")>
        Public Property Type As Integer

        <JsonProperty("proved")>
        <XmlElement(ElementName:="proved")>
        Public Property Proved As Boolean

    End Class

End Class
