''' <summary>
''' Represents a tag type as a row object of the table with ID "2G", built on
''' clCheckableNotifyRowObjectsBase. Each property keeps its value in a private field and is linked
''' to a table field by its FieldID attribute. The constructors pass a data block, and optionally a
''' row identifier or row data, to the base class. GetTags uses the inherited DataBlock and Key to
''' load every tag that refers to this type.
''' </summary>
<TableID("2G")>
Public Class clTagType
    Inherits clCheckableNotifyRowObjectsBase

#Region "Fields"

    Private _TypeName As String
    Private _TypeComment As String
    Private _ObjectTableID As String
    ''' <summary>
    ''' Holds a value of clTagAction.enTagAction. It is stored under field 2G802.
    ''' </summary>
    Private _Actions As clTagAction.enTagAction
    Private _ElevatedEditOnly As Boolean
    Private _ElevatedOverride As Boolean
    Private _ElevatedUser As String
    Private _ColorHexCode As String

    ''' <summary>
    ''' Nullable, so "no priority" (Nothing) stays distinct from a priority of 0.
    ''' </summary>
    Private _Priority As Integer?


#End Region

#Region "Properties"

    ''' <summary>
    ''' The Type of this Tag
    ''' </summary>
    <FieldID("2G800")>
    Public Property TypeName As String
        Get
            Return _TypeName
        End Get
        Set(value As String)
            _TypeName = value
        End Set
    End Property

    ''' <summary>
    ''' A Text to further explain the types of this tag
    ''' </summary>
    <FieldID("2G801")>
    Public Property TypeComment As String
        Get
            Return _TypeComment
        End Get
        Set(value As String)
            _TypeComment = value
        End Set
    End Property

    ''' <summary>
    ''' The FieldID attribute, not the declaration position, links a property to its field. Here
    ''' 2G803 is declared before Actions, which uses 2G802.
    ''' </summary>
    <FieldID("2G803")>
    Public Property ObjectTableID As String
        Get
            Return _ObjectTableID
        End Get
        Set(value As String)
            _ObjectTableID = value
        End Set
    End Property

    <FieldID("2G802")>
    Public Property Actions As clTagAction.enTagAction
        Get
            Return _Actions
        End Get
        Set(value As clTagAction.enTagAction)
            _Actions = value
        End Set
    End Property

    ''' <summary>
    ''' If a row is tagged with this tag, you may not edit them
    ''' </summary>
    <FieldID("2G805")>
    Public Property ElevatedEditOnly As Boolean
        Get
            Return _ElevatedEditOnly
        End Get
        Set(value As Boolean)
            _ElevatedEditOnly = value
        End Set
    End Property
    ''' <summary>
    ''' If a row is tagged with this tag, all other current users can still edit it
    ''' </summary>
    <FieldID("2G804")>
    Public Property ElevatedOverride As Boolean
        Get
            Return _ElevatedOverride
        End Get
        Set(value As Boolean)
            _ElevatedOverride = value
        End Set
    End Property
    ''' <summary>
    ''' Uses field 2G698, outside the 2G80x range that the other properties use.
    ''' </summary>
    <FieldID("2G698")>
    Public Property ElevatedUser As String
        Get
            Return _ElevatedUser
        End Get
        Set(value As String)
            _ElevatedUser = value
        End Set
    End Property

    <FieldID("2G807")>
    Public Property ColorHexCode As String
        Get
            Return _ColorHexCode
        End Get
        Set(value As String)
            _ColorHexCode = value
        End Set
    End Property

    <FieldID("2G806")>
    Public Property Priority As Integer?
        Get
            Return _Priority
        End Get
        Set(value As Integer?)
            _Priority = value
        End Set
    End Property


#End Region

#Region "Constructors"


    ''' <summary>
    ''' Leaves every field at its default (Nothing, False or no priority) and uses the base class's
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(Datablock As clDataBlock, oIdentifier As clRowIdentifier)
        MyBase.New(Datablock, oIdentifier)
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Queries the HI table and selects the fields of both HI and HA. The inner join with HA keeps
    ''' only HI rows that have a matching HA row. The filter takes rows whose field "2F62G" equals
    ''' this type's Key. Each result row becomes a clTag that shares this object's DataBlock. When
    ''' nothing matches, the result is an empty list.
    ''' </summary>
    Public Function GetTags() As List(Of clTag)
        Dim oQuery As New clSQLQueryNew(xtbl.HI.Table, enSqlFlags.None)
        oQuery.Fields.AddRange(xtbl.HI.Table.Fields)
        oQuery.Fields.AddRange(xtbl.HA.Table.Fields)
        oQuery.From.AddTable(xtbl.HA.Table, JOIN_TYPE.INNER_JOIN)
        oQuery.Where.AddSimplePart("2F62G", Key)

        Return oQuery.GetRows(DataBlock).Select(Function(oRow) New clTag(DataBlock, oRow)).ToList
    End Function

#End Region

End Class
