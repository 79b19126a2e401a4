' Maps one row of table "B3", a person's identity document, to an object that XmlSerializer and
' Json.NET read and write under the lower-case names below. Each property is bound to one field of
' the row through its FieldID attribute. The row constructor passes the row to the base class, and
' SetReferences ties the row to its "B0" record through field B36B0.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Legitimation einer Person (Tabelle "B3"), exportiert und importiert mit der Person.
''' </summary>
<Serializable, XmlType(TypeName:="identification")>
Public Class clOpenDataIdentification
    Inherits clOpenDataObject

    ''' <summary>
    ''' The serializers need this parameterless constructor so they can create the object before
    ''' setting its properties.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "B3"
        End Get
    End Property

    <XmlElement(ElementName:="documentnumber")>
    <JsonProperty("documentnumber")>
    <FieldID("B3800")>
    Public Property DocumentNumber As String

    <XmlElement(ElementName:="documenttype")>
    <JsonProperty("documenttype")>
    <FieldID("B3801")>
    Public Property DocumentType As String

    ''' <summary>
    ''' This is nullable, so a document without a start date stays Nothing instead of becoming
    ''' Date.MinValue.
    ''' </summary>
    <XmlElement(ElementName:="validfrom")>
    <JsonProperty("validfrom")>
    <FieldID("B3802")>
    Public Property ValidFrom As Date?

    <XmlElement(ElementName:="validuntil")>
    <JsonProperty("validuntil")>
    <FieldID("B3803")>
    Public Property ValidUntil As Date?

    <XmlElement(ElementName:="issuer")>
    <JsonProperty("issuer")>
    <FieldID("B3804")>
    Public Property Issuer As String

    <XmlElement(ElementName:="placeofissue")>
    <JsonProperty("placeofissue")>
    <FieldID("B3805")>
    Public Property PlaceOfIssue As String

    <XmlElement(ElementName:="countryofissue")>
    <JsonProperty("countryofissue")>
    <FieldID("B3807")>
    Public Property CountryOfIssue As String

    <XmlElement(ElementName:="verifiedby")>
    <JsonProperty("verifiedby")>
    <FieldID("B3808")>
    Public Property VerifiedBy As String

    <XmlElement(ElementName:="presented")>
    <JsonProperty("presented")>
    <FieldID("B3809")>
    Public Property Presented As String

    <XmlElement(ElementName:="remark")>
    <JsonProperty("remark")>
    <FieldID("B3810")>
    Public Property Remark As String

    ''' <summary>
    ''' This override only attaches this type's names. Because XmlElement sits on an array, each
    ''' custom field is written as its own repeated customfield element with no wrapper, while JSON
    ''' keeps them as one customfields array.
    ''' </summary>
    <XmlElement(ElementName:="customfield")>
    <JsonProperty("customfields")>
    Public Overrides Property CustomFields() As clCustomField()
        Get
            Return MyBase.CustomFields()
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields() = value
        End Set
    End Property

    ''' <summary>
    ''' Only a target from table "B0" is accepted, and its key goes into B36B0. A missing target, or
    ''' one from any other table, throws clOpenDataException; when riTarget is Nothing the message
    ''' shows an empty table ID.
    ''' </summary>
    Protected Overrides Sub SetReferences(oSettings As eAgentur.clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)
        If riTarget IsNot Nothing AndAlso riTarget.TableID = "B0" Then
            oRow.SetFieldData("B36B0", riTarget.Key, False)
        Else
            Throw New clOpenDataException(_TF("Set Referenz Legitimation falsche TableID {0}", riTarget?.TableID))
        End If
    End Sub
End Class
