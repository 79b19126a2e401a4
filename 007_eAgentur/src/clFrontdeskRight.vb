' Maps rows of table 47 to frontdesk right objects, each with a right name, description, portal
' type and two access-level flag fields, and offers shared lookups of the rights that pass one
' fixed filter. GetActiveRightsQuery builds that filter for both lookups: GetActiveRights caches
' only the matching row keys per portal-type list, while GetActiveRightsList returns full objects
' uncached. Both flag setters run NormalizeAccessFlags, so a stored level holding Write also holds
' Read.
Imports System.ComponentModel
Imports mimevel.common.Exceptions
Imports eAgentur.xtbl

<TableID("47")>
Public Class clFrontdeskRight
    Inherits clRowObjectsBase

    Public Class Rights
        Public Const Admin As String = "Admin"
        Public Const Inbox As String = "Inbox"
    End Class

    ' Zugriffslevel.
    <Flags()> Public Enum enFrontdeskAccessLevel
        <description("Kein Recht")> None = 0
        <description("Lesen")> Read = 1
        <description("Schreiben")> Write = 2
        <description("Vollzugriff")> All = 3
    End Enum

    Public Enum enFrontdeskRightSource
        <description("Globales Recht")> GlobalDefault
        <description("Benutzer Recht")> UserDefault
        <description("Individuelles Recht")> Weblogin
    End Enum

    <FieldID("47000")>
    Public Property Right As String

    <FieldID("47800")>
    Public Property Description As String

    Private _actionFlags As enFrontdeskAccessLevel

    <FieldID("47801")>
    Public Property ActionFlags As enFrontdeskAccessLevel
        Get
            Return _actionFlags
        End Get
        Set(value As enFrontdeskAccessLevel)
            _actionFlags = NormalizeAccessFlags(value)
        End Set
    End Property
    Private _defaultActionFlags As enFrontdeskAccessLevel

    <FieldID("47802")>
    Public Property DefaultActionFlags As enFrontdeskAccessLevel
        Get
            Return _defaultActionFlags
        End Get
        Set(value As enFrontdeskAccessLevel)
            _defaultActionFlags = NormalizeAccessFlags(value)
        End Set
    End Property

    <FieldID("47803")>
    Public Property PortalType As String


    Public Sub New()
        MyBase.New()
        Me.Owner = FR.Table.DefaultOwner
    End Sub
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Overrides Sub SetDefaults()
        SetField("47999", FR.Table.DefaultOwner)
    End Sub

    Public Shared Function GetActiveRights(oPortalTypeFilterList As List(Of String)) As HashSet(Of String)
        ' A Nothing filter becomes an empty list, so it shares the cache entry and query of an
        ' explicitly empty list.
        If oPortalTypeFilterList Is Nothing Then oPortalTypeFilterList = New List(Of String)()
        ' The filter values are joined in their given order, so the same values in another order
        ' get a separate cache entry.
        Dim sCachekey As String = $"active_frontdesk_rights/{String.Join("/"c, oPortalTypeFilterList)})"

        ' On a miss the factory runs against the session's data block; the entry is tied to table
        ' id 47 and lives one day (86,400,000 ms).
        Return SessionInfo.DataBlock.Cache.GetCacheEntryOrCreate(Of HashSet(Of String))(sCachekey, {"47"}, CInt(TimeSpan.FromDays(1).TotalMilliseconds),
         Function()
             Dim oQuery = GetActiveRightsQuery(oPortalTypeFilterList)
             oQuery.Fields.AddRange({"47000", "47999"})
             Dim oDefinedRights As List(Of clRowData) = oQuery.GetRowDataList(SessionInfo.DataBlock)
             Return oDefinedRights.Select(Function(rdRight) rdRight.Key).ToHashSet()
         End Function)
    End Function

    Public Shared Function GetActiveRightsList(oDataBlock As clDataBlock, oPortalTypeFilterList As List(Of String)) As List(Of clFrontdeskRight)
        If oPortalTypeFilterList Is Nothing Then oPortalTypeFilterList = New List(Of String)
        Dim oQuery = GetActiveRightsQuery(oPortalTypeFilterList)
        ' Unlike GetActiveRights this result is not cached and is read through the caller's data
        ' block.
        Return oQuery.GetRows(Of clFrontdeskRight)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clFrontdeskRight(db, rd))
    End Function

    Private Shared Function GetActiveRightsQuery(oPortalTypeFilterList As List(Of String)) As clSQLQueryNew
        Dim oPortalTypeFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
        ' A right passes this OR group if its portal type is empty or null, or is in the filter
        ' list, so rights without a portal type pass any filter.
        oPortalTypeFilter.AddSimplePart("47803", "", mdPublicEnums.enClause_Operator.Clause_EqualOrNull)
        oPortalTypeFilter.Parts.Add(New clSQLQueryNew.clConditionIn("47803", oPortalTypeFilterList))
        Dim oQuery As New clSQLQueryNew(FR.Table, enSqlFlags.None)
        ' All three parts must hold: field 47804 is True, field 47999 (the one SetDefaults fills)
        ' equals the settings UID, and the portal-type group matches.
        oQuery.Where.AddSimplePart("47804", True)
        oQuery.Where.AddSimplePart("47999", mdGlobals.Settings.UID)
        oQuery.Where.Parts.Add(oPortalTypeFilter)
        Return oQuery
    End Function

    ''' <summary>
    ''' Adds Read whenever Write is set, e.g. Write (2) becomes 2 Or 1 = 3 (All); None (0), Read (1)
    ''' and All (3) come back unchanged.
    ''' </summary>
    Public Shared Function NormalizeAccessFlags(value As enFrontdeskAccessLevel) As enFrontdeskAccessLevel
        If value.HasFlag(enFrontdeskAccessLevel.Write) Then
            value = value Or enFrontdeskAccessLevel.Read
        End If
        Return value
    End Function
End Class
