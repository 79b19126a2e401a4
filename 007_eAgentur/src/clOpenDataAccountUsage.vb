' Maps one account-usage record to and from the opendata model and finds the records that belong
' to a given target. SetSpecialFields turns bits of field 19800 into Types, fields 19811 and 19810
' into Mandate, and an empty 19620 into ForAllContractsOfProduct. GetSpecialFields does the
' reverse and adds owner and link fields taken from riTarget. GetOpendataAccountUsagesForTarget
' filters candidate rows by the IDs a database function returns and by those same bits.
Imports System.Data.Common

Public Class clOpenDataAccountUsage
    Inherits clOpenDataObject

#Region "Properties"
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "19"
        End Get
    End Property

    Private _Types As clOpenDataUsageType
    <Newtonsoft.Json.JsonProperty("types")>
    <System.Xml.Serialization.XmlElement(ElementName:="types")>
    Public Property Types As clOpenDataUsageType
        Get
            Return _Types
        End Get
        Set(value As clOpenDataUsageType)
            _Types = value
        End Set
    End Property

    Private _Mandate As clOpenDataMandateInfo
    <Newtonsoft.Json.JsonProperty("mandate")>
    <System.Xml.Serialization.XmlElement(ElementName:="mandate")>
    Public Property Mandate As clOpenDataMandateInfo
        Get
            Return _Mandate
        End Get
        Set(value As clOpenDataMandateInfo)
            _Mandate = value
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValueHandling.Ignore, JSON leaves out validfrom while it holds the default Date
    ''' value. ValidTo and Mandate.Signed behave the same way.
    ''' </summary>
    Private _ValidFrom As Date
    <Newtonsoft.Json.JsonProperty("validfrom", DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(clOpenDataDateConverter))>
    <System.Xml.Serialization.XmlElement(ElementName:="validfrom", DataType:="date")>
    <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    <FieldIDs("19806")>
    Public Property ValidFrom As Date
        Get
            Return _ValidFrom
        End Get
        Set(value As Date)
            _ValidFrom = value
        End Set
    End Property

    Private _ValidTo As Date
    <Newtonsoft.Json.JsonProperty("validuntil", DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
    <Newtonsoft.Json.JsonConverter(GetType(clOpenDataDateConverter))>
    <System.Xml.Serialization.XmlElement(ElementName:="validuntil", DataType:="date")>
    <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    <FieldIDs("19807")>
    Public Property ValidTo As Date
        Get
            Return _ValidTo
        End Get
        Set(value As Date)
            _ValidTo = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is read from field 19620 and written back to it. True means no 19620 value is
    ''' written; false writes riTarget.Key into it.
    ''' </summary>
    Private _ForAllContractsOfProduct As Boolean
    <Newtonsoft.Json.JsonProperty("forallcontractsofproduct")>
    <System.Xml.Serialization.XmlElement(ElementName:="forallcontractsofproduct")>
    Public Property ForAllContractsOfProduct As Boolean
        Get
            Return _ForAllContractsOfProduct
        End Get
        Set(value As Boolean)
            _ForAllContractsOfProduct = value
        End Set
    End Property


#Region "AdditionalFieldIDs"

    ''' <summary>
    ''' Both overrides only set the serialized names (xpectofields/xpectofield,
    ''' customfields/customfield). The values are still stored in the base class.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("xpectofields")>
    <System.Xml.Serialization.XmlElement(ElementName:="xpectofield")>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty("customfields")>
    <System.Xml.Serialization.XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

#End Region


#End Region

    Public Sub New()
            MyBase.New()
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
            MyBase.New(oSettings, oRow)
    End Sub


    ''' <summary>
    ''' Types is replaced only when field 19800 exists, and only positions 0, 8, 9, 10 and 16 are
    ''' tested. For example, if IsBitSet is true at 0 and 3, Types becomes [0]. A value with none of
    ''' the five set gives an empty Types, not Nothing.
    ''' </summary>
    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        If oRow.ContainsField("19800") Then
            Dim nTypes As New List(Of Integer)
            For Each nType As Integer In {0, 8, 9, 10, 16}
                If IsBitSet(oRow.FieldData("19800", Nothing).ValueInteger, nType) Then nTypes.Add(nType)
            Next
            Me.Types = New clOpenDataUsageType(nTypes)

        End If
        ' A mandate is built only when 19811 holds a value. The reference is read from 19810
        ' alongside it and may be empty.
        If oRow.FieldData("19811", Nothing).Empty = False Then
            Dim nMandate As New clOpenDataMandateInfo
            nMandate.Signed = oRow.FieldData("19811", Nothing).ValueDate
            nMandate.Reference = oRow.FieldData("19810", Nothing).ValueString
            Me.Mandate = nMandate
        End If
        ' An empty 19620 gives True and a filled one gives False, which matches how
        ' GetSpecialFields writes 19620 only for False.
        Me.ForAllContractsOfProduct = oRow.FieldData("19620", Nothing).Empty
    End Sub

    ''' <summary>
    ''' With no Mandate, 19811 and 19810 are still added, with Nothing values, so the two fields are
    ''' always included.
    ''' </summary>
    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim oFields As List(Of clRowData.clFieldData) = MyBase.GetSpecialFields(oSettings, riTarget)
        If Not Me.Mandate Is Nothing Then
            oFields.Add(New clRowData.clFieldData("19811", Mandate.Signed))
            oFields.Add(New clRowData.clFieldData("19810", Mandate.Reference))
        Else

            oFields.Add(New clRowData.clFieldData("19811", Nothing))
            oFields.Add(New clRowData.clFieldData("19810", Nothing))
        End If
        ' Types is folded back into one integer by calling SetBit for each entry; for example,
        ' Types [0, 8] gives bits 0 and 8. An empty Types gives 0, and because VB reads 0 as
        ' False, 19800 is then added as Nothing.
        Dim nValue As Integer = 0
        For Each nType As Integer In Me.Types.Type
            nValue = SetBit(nValue, nType)
        Next
        If nValue Then
            oFields.Add(New clRowData.clFieldData("19800", nValue))
        Else
            oFields.Add(New clRowData.clFieldData("19800", Nothing))
        End If
        ' Field 19720 takes riTarget's owner, and 19610 takes the first 20610 value the DataBlock
        ' finds for riTarget, so these steps rely on riTarget being passed.
        oFields.Add(New clRowData.clFieldData("19720", riTarget.Owner))
        oFields.Add(New clRowData.clFieldData("19610", oSettings.DataBlock.GetDom("20610", enDOMFunction.DOMFirst, riTarget, False)))
        If Not ForAllContractsOfProduct Then oFields.Add(New clRowData.clFieldData("19620", riTarget.Key))
        Return oFields
    End Function

    ''' <summary>
    ''' Returns an empty list when the target's TableID is not "20", when ExcludeFields contains
    ''' 19000, or when no 20610 value resolves for the target.
    ''' </summary>
    Public Shared Function GetOpendataAccountUsagesForTarget(oSettings As clOpenDataSettings, oKVIdentifier As clRowIdentifier, oTarget As clRowIdentifier) As List(Of clOpenDataAccountUsage)
        Dim nList As New List(Of clOpenDataAccountUsage)
        If oTarget.TableID <> "20" Then Return nList
        If oSettings.ExcludeFields.Contains("19000") Then Return nList

        ' The query starts from all fields of xtbl.ZK.Table and keeps rows whose 196B2 and 19999
        ' match oKVIdentifier's key and owner and whose 19720 matches the target's owner.
        Dim oQuery As New clSQLQueryNew(xtbl.ZK.Table, enSqlFlags.None)
        oQuery.Fields.AddRange(xtbl.ZK.Table.Fields)
        oQuery.Where.AddSimplePart("196B2", oKVIdentifier.Key)
        oQuery.Where.AddSimplePart("19999", oKVIdentifier.Owner)
        oQuery.Where.AddSimplePart("19720", oTarget.Owner)
        Dim oParams As New List(Of DbParameter)
        ' The first 20610 value for the row where 20000 is the target key and 20999 its owner
        ' becomes a key in xtbl.KU.Table. Its key and owner then feed the GetZweckkontenList
        ' parameters.
        Dim oMG As clRowIdentifier = New clRowIdentifier(MakeText(oSettings.DataBlock.GetDom("20610", enDOMFunction.DOMFirst, {New String() {"20000", oTarget.Key}, New String() {"20999", oTarget.Owner}})), xtbl.KU.Table)
        If oMG.IsEmpty Then Return nList
        oParams.Add(DBLayer.NewParameter("@MgNr", oMG.Key))
        oParams.Add(DBLayer.NewParameter("@Owner", oMG.Owner))
        oParams.Add(DBLayer.NewParameter("@Produkt", oTarget.Owner))
        oParams.Add(DBLayer.NewParameter("@VertragsNr", oTarget.Key))
        Dim ZkSql As String = "SELECT ZK_ID FROM GetZweckkontenList(@MgNr, @Owner, @Produkt, @VertragsNr)"
        ' The IDs returned by GetZweckkontenList restrict 19000 through an IN condition, so a row
        ' has to match the simple filters and also appear in this list.
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("19000", oSettings.DataBlock.GetDataEngine().GetListFromQuery(ZkSql, False, False, oParams.ToArray, True, -1)))
        For Each rData As clRowData In oQuery.GetRowDataList(oSettings.DataBlock)
            ' Rows that lack required fields are skipped. Of the rest, only rows with at least one
            ' of positions 0, 8, 9, 10 or 16 set in 19800 are kept, which are the same positions
            ' SetSpecialFields reads.
            If CheckRowForRequiredFields(rData, oSettings.MetaInfo, Nothing) Then
                Dim nAdd As Boolean = False
                For Each nType As Integer In {0, 8, 9, 10, 16}
                    nAdd = nAdd OrElse (IsBitSet(rData.FieldData("19800", Nothing).ValueInteger, nType))
                Next
                If nAdd Then
                    nList.Add(New clOpenDataAccountUsage(oSettings, rData))
                End If
            End If
        Next
        Return nList
    End Function

#Region "contained Classes"
    <System.Serializable>
    <System.Xml.Serialization.XmlType(typeName:="type")>
    Public Class clOpenDataUsageType


        Private mColTypes As List(Of Integer)

        Public Sub New()
        End Sub
        Public Sub New(colTypes As List(Of Integer))
            Me.mColTypes = colTypes
        End Sub

        ''' <summary>
        ''' The getter returns a new array, or Nothing after the parameterless constructor. The
        ''' setter refills the list in place, creating it if needed, so Nothing leaves it empty.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("type")>
        <System.Xml.Serialization.XmlElement(ElementName:="type")>
        Public Property Type As Integer()
            Get
                Return mColTypes?.ToArray
            End Get
            Set(value As Integer())
                If mColTypes Is Nothing Then mColTypes = New List(Of Integer)
                mColTypes.Clear()
                If Not value Is Nothing Then mColTypes.AddRange(value)
            End Set
        End Property

    End Class

    <System.Serializable>
    <System.Xml.Serialization.XmlType(typeName:="mandate")>
    Public Class clOpenDataMandateInfo
        Private _Signed As Date

        <Newtonsoft.Json.JsonProperty("signed", DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
        <Newtonsoft.Json.JsonConverter(GetType(clOpenDataDateConverter))>
        <System.Xml.Serialization.XmlElement(ElementName:="signed", DataType:="date")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property Signed As Date
            Get
                Return _Signed
            End Get
            Set(value As Date)
                _Signed = value
            End Set
        End Property


        Private _Reference As String
        <Newtonsoft.Json.JsonProperty("reference")>
        <System.Xml.Serialization.XmlElement(ElementName:="reference")>
        Public Property Reference As String
            Get
                Return _Reference
            End Get
            Set(value As String)
                _Reference = value
            End Set
        End Property

    End Class
#End Region

End Class
