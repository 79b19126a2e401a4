' Maps one row of table "15", a person's investment experience, to an object that XmlSerializer
' and Json.NET read and write under the lower-case names below. Each property is bound to one
' field of the row through its FieldID attribute. The row constructor passes the row to the base
' class, and the empty one serves the serializers. SetReferences attaches the row to its "B0"
' record through field 156B0.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Anlageerfahrung einer Person (Tabelle "15"), exportiert mit dem Kunden und beim Import der
''' Person zugeordnet.
''' </summary>
<Serializable, XmlType(TypeName:="investmentsurvey")>
Public Class clOpenDataInvestmentSurvey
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
            Return "15"
        End Get
    End Property

    <XmlElement(ElementName:="date")>
    <JsonProperty("date")>
    <FieldID("15800")>
    Public Property SurveyDate As Date?

    ''' <summary>Bitfeld der Produktklassen (Bitnummer = enOpenDataInvestmentType).</summary>
    <XmlElement(ElementName:="productclasses")>
    <JsonProperty("productclasses")>
    <FieldID("15801")>
    Public Property ProductClasses As Integer

    <XmlElement(ElementName:="experienceupto3years")>
    <JsonProperty("experienceupto3years")>
    <FieldID("15803")>
    Public Property ExperienceUpTo3Years As String

    <XmlElement(ElementName:="experienceupto5years")>
    <JsonProperty("experienceupto5years")>
    <FieldID("15804")>
    Public Property ExperienceUpTo5Years As String

    <XmlElement(ElementName:="experienceover5years")>
    <JsonProperty("experienceover5years")>
    <FieldID("15805")>
    Public Property ExperienceOver5Years As String

    ''' <summary>
    ''' TransactionCount and TransactionValue are plain Integer, so a missing element reads as 0 and
    ''' cannot be told apart from an explicit zero.
    ''' </summary>
    <XmlElement(ElementName:="transactioncount")>
    <JsonProperty("transactioncount")>
    <FieldID("15806")>
    Public Property TransactionCount As Integer

    <XmlElement(ElementName:="transactionvalue")>
    <JsonProperty("transactionvalue")>
    <FieldID("15807")>
    Public Property TransactionValue As Integer

    ''' <summary>
    ''' This is a plain Boolean, so a survey without this element reads as not signed.
    ''' </summary>
    <XmlElement(ElementName:="signed")>
    <JsonProperty("signed")>
    <FieldID("15810")>
    Public Property Signed As Boolean

    <XmlElement(ElementName:="remark")>
    <JsonProperty("remark")>
    <FieldID("15811")>
    Public Property Remark As String

    ''' <summary>
    ''' ValidFrom and ValidUntil are nullable, so an open start or end stays Nothing rather than
    ''' Date.MinValue.
    ''' </summary>
    <XmlElement(ElementName:="validfrom")>
    <JsonProperty("validfrom")>
    <FieldID("15818")>
    Public Property ValidFrom As Date?

    <XmlElement(ElementName:="validuntil")>
    <JsonProperty("validuntil")>
    <FieldID("15819")>
    Public Property ValidUntil As Date?

    ''' <summary>
    ''' The experience fields and Profession are plain Integer codes, so each one reads as 0 when
    ''' its element is absent.
    ''' </summary>
    <XmlElement(ElementName:="experience")>
    <JsonProperty("experience")>
    <FieldID("15820")>
    Public Property Experience As Integer

    <XmlElement(ElementName:="experienceinyears")>
    <JsonProperty("experienceinyears")>
    <FieldID("15821")>
    Public Property ExperienceInYears As Integer

    <XmlElement(ElementName:="experiencecrypto")>
    <JsonProperty("experiencecrypto")>
    <FieldID("15822")>
    Public Property ExperienceCrypto As Integer

    <XmlElement(ElementName:="experiencecryptotransactionshare")>
    <JsonProperty("experiencecryptotransactionshare")>
    <FieldID("15823")>
    Public Property ExperienceCryptoTransactionShare As Integer

    <XmlElement(ElementName:="experiencebyprofession")>
    <JsonProperty("experiencebyprofession")>
    <FieldID("15824")>
    Public Property ExperienceByProfession As Integer

    <XmlElement(ElementName:="profession")>
    <JsonProperty("profession")>
    <FieldID("15825")>
    Public Property Profession As Integer

    ''' <summary>
    ''' Unlike the Integer fields, Score is nullable, so a survey without a score keeps Nothing
    ''' instead of 0.
    ''' </summary>
    <XmlElement(ElementName:="score")>
    <JsonProperty("score")>
    <FieldID("15826")>
    Public Property Score As Decimal?

    ''' <summary>
    ''' This override only attaches this type's names. Because XmlElement sits on an array, each
    ''' custom field is written as its own repeated customfield element with no wrapper, while JSON
    ''' keeps them as one customfields array; the getter and setter go straight to the base.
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
    ''' Only a target from table "B0" is accepted, and its key is written into 156B0. A missing
    ''' target, or one from any other table, throws clOpenDataException; when riTarget is Nothing
    ''' the message shows an empty table ID.
    ''' </summary>
    Protected Overrides Sub SetReferences(oSettings As eAgentur.clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)
        If riTarget IsNot Nothing AndAlso riTarget.TableID = "B0" Then
            oRow.SetFieldData("156B0", riTarget.Key, False)
        Else
            Throw New clOpenDataException(_TF("Set Referenz Anlageerfahrung falsche TableID {0}", riTarget?.TableID))
        End If
    End Sub
End Class
