''' <summary>
''' Maps one row of table "44" onto typed properties, each tagged with a FieldID, and hands all
''' construction to clRowObjectsBase using a data block alone or with an identifier or existing row
''' data.
''' </summary>
Public Class clUserLogin
    Inherits clRowObjectsBase
    Public Overrides ReadOnly Property TableID() As String
        Get
            ' Must match the table id passed to clRowIdentifier in the ID-and-owner constructor.
            Return "44"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strULID As String, ByVal strOwner As String)
        ' Builds the identifier here so callers need only the ID and owner strings.
        MyBase.New(oDataBlock, New clRowIdentifier(strULID, strOwner, "44"))
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Overrides Sub SetDefaults()

    End Sub

    <FieldID("44645")> Public Property WebLoginID As String
    <FieldID("44804")> Public Property Type As String
    <FieldID("44805")> Public Property Details As String
    <FieldID("44803")> Public Property PortalDomain As String
    <FieldID("44806")> Public Property IPAddress As String
    <FieldID("44903")> Public Property Created As DateTime?
    ''' <summary>
    ''' Formats with the current culture's short date pattern "d", returning an empty string when
    ''' Created has no value.
    ''' </summary>
    Public ReadOnly Property CreatedAsDate As String
        Get
            If Created.HasValue Then
                Return Created.Value.ToString("d")
            Else
                Return ""
            End If
        End Get
    End Property
    <FieldID("44904")> Public Property CreatedBy As String
    ''' <summary>
    ''' Not nullable, unlike Created, so an unset value reads as DateTime.MinValue.
    ''' </summary>
    <FieldID("44907")> Public Property Modified As DateTime
    <FieldID("44908")> Public Property ModifiedBy As String

End Class
