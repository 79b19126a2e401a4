' Maps rows of table 48, each linking a frontdesk right name to one target row given by table id
' and key, with an access level normalized the same way as on clFrontdeskRight.
' GetMappingsForTarget fetches the mappings for one target and keeps only those whose right is in
' the cached set from clFrontdeskRight.GetActiveRights, so that set and its portal-type filter
' decide which mappings come back.
Imports mimevel.common.Exceptions
Imports eAgentur.xtbl

<TableID("48")>
Public Class clFrontdeskRightMapping
    Inherits clRowObjectsBase

    <FieldID("48647")>
    Public Property Right As String

    <FieldID("48800")>
    Public Property TargetTable As String

    <FieldID("48801")>
    Public Property TargetKey As String

    Private _actionFlags As clFrontdeskRight.enFrontdeskAccessLevel

    <FieldID("48803")>
    Public Property ActionFlags As clFrontdeskRight.enFrontdeskAccessLevel
        Get
            Return _actionFlags
        End Get
        Set(value As clFrontdeskRight.enFrontdeskAccessLevel)
            _actionFlags = clFrontdeskRight.NormalizeAccessFlags(value)
        End Set
    End Property

    Public Property Target As clRowIdentifier
        Get
            ' An empty TargetTable yields an empty identifier instead of one built from a blank
            ' table id.
            If mdTools.IsEmpty(Me.TargetTable) Then
                Return New clRowIdentifier()
            Else
                Return New clRowIdentifier(TargetKey, mdGlobals.Settings.UID, TargetTable)
            End If

        End Get
        Set(value As clRowIdentifier)
            ' Assigning Nothing leaves both fields untouched; an identifier failing
            ' IsValidIdentifier throws before either field is written.
            If value Is Nothing Then Exit Property
            If Not mdTools.IsValidIdentifier(value) Then Throw New MimevelException("Kein gültiger Identifier übergeben.")
            Me.TargetKey = value.Key
            Me.TargetTable = value.TableID
        End Set
    End Property


    Public Sub New()
        MyBase.New()
        Me.Owner = FM.Table.DefaultOwner
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
        FillObject(oRow)
    End Sub

    Public Shared Function GetMappingsForTarget(oDatablock As clDataBlock, oTargetRowIdentifier As clRowIdentifier, oPortalTypeFilterList As List(Of String)) As List(Of clFrontdeskRightMapping)
        If oTargetRowIdentifier Is Nothing Then Throw New ArgumentNullException(NameOf(oTargetRowIdentifier))

        Dim oActiveRights As HashSet(Of String) = clFrontdeskRight.GetActiveRights(oPortalTypeFilterList)
        Dim oQuery = New clSQLQueryNew(FM.Table, enSqlFlags.None)
        oQuery.Where.AddSimplePart("48801", oTargetRowIdentifier.Key)
        oQuery.Where.AddSimplePart("48800", oTargetRowIdentifier.TableID)
        ' Limiting the right field to the active set drops mappings whose right fails the
        ' active-rights filter or lies outside the portal-type filter.
        oQuery.Where.AddSimplePart("48647", oActiveRights.ToList(), mdPublicEnums.enClause_Operator.Clause_IN)

        Return oQuery.GetRowDataList(oDatablock).ConvertAll(Function(rd) New clFrontdeskRightMapping(oDatablock, rd))
    End Function

    Public Overrides Sub SetDefaults()
        SetField("48999", FM.Table.DefaultOwner)
    End Sub

End Class
