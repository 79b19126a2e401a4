' Row object for case types stored in table 7S; each property is bound to a column through its
' FieldID attribute. The Settings column holds an XML property bag that clCaseTypeSettings parses
' when read and rebuilds when assigned.
Imports xpCore

<TableID("7S")>
Public Class clCaseType
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Both special prefixes below begin with this common prefix, so a test against it also matches
    ''' them.
    ''' </summary>
    Public Const SpecialCase_Prefix As String = "SPVG_"

    Public Const UebertragungsVorgangPrefix = "SPVG_UV"
    Public Const ComplaintCasePrefix = "SPVG_CM"

    Sub New()
        MyBase.New()
    End Sub

    Public Class clCaseTypeSettings

        Sub New(xml As String)
            Dim propBag As New clXMLPropBag
            ' Input that is Nothing or does not start with "<XML" leaves every setting at its
            ' default.
            If xml IsNot Nothing AndAlso xml.StartsWithCI("<XML") Then
                propBag.XML = xml
                CaseSubject = propBag.GetXMLValue("case", "subject", "").ToString
                EventSubject = propBag.GetXMLValue("event", "subject", "").ToString
                EventType = propBag.GetXMLValue("event", "type", "").ToString
                DMSTyp = propBag.GetXMLValue("file", "dmstyp", "").ToString
                AddDocumentsToOpenCase = mdTypes.MakeBool(propBag.GetXMLValue("casetype", "adddocumentstoopencase", "False"))
            End If
        End Sub

        Public Function GetXml() As String
            ' Returns Nothing when subject, event subject and DMS type are all empty, so EventType
            ' or AddDocumentsToOpenCase set alone are not stored.
            If IsEmpty(CaseSubject) AndAlso IsEmpty(EventSubject) AndAlso IsEmpty(DMSTyp) Then Return Nothing
            Dim propBag As New clXMLPropBag
            propBag.SetXMLValue("case", "subject", CaseSubject, False)
            propBag.SetXMLValue("event", "subject", EventSubject, False)
            propBag.SetXMLValue("event", "type", EventType, False)
            propBag.SetXMLValue("file", "dmstyp", DMSTyp, False)
            propBag.SetXMLValue("casetype", "adddocumentstoopencase", AddDocumentsToOpenCase.ToString, False)
            Return propBag.XML
        End Function

        Public Property CaseSubject As String

        Public Property EventSubject As String

        Public Property EventType As String

        Public Property DMSTyp As String

        Public Property AddDocumentsToOpenCase As Boolean

    End Class

    Public Property TypeSettings As clCaseTypeSettings
        Get
            ' Each read parses a new object, so changes to it reach Settings only when the object
            ' is assigned back.
            Return New clCaseTypeSettings(Settings)
        End Get
        Set(value As clCaseTypeSettings)
            Settings = value.GetXml
        End Set
    End Property


    Sub New(oDataBlock As clDataBlock, strType As String)
        ' Identifies the row by the given type and the default owner of xtbl.CY's table.
        MyBase.New(oDataBlock, New clRowIdentifier(strType, xtbl.CY.Table.DefaultOwner, xtbl.CY.Table))
    End Sub

    Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    <FieldID("7S000")>
    Public Property ID As String

    <FieldID("7S800")>
    Public Property Name As String

    <FieldID("7S801")>
    Public Property NeedsVerification As Boolean

    <FieldID("7S803")>
    Public Property Obsolete As Boolean

    <FieldID("7S802")>
    Public Property Sort As String

    <FieldID("7S804")>
    Public Property UserOnOpen As String

    <FieldID("7S805")>
    Public Property UserOnVerificationNeeded As String

    <FieldID("7S807")>
    Public Property Settings As String

End Class
