' Maps one row of table "45" (a web login) onto properties, each bound to a database field through
' its FieldID attribute. Rows are loaded through the SetWeblogin overloads, which all end in
' FillObject. Target and Address turn stored key fields into row identifiers and back.
' IsUniqueLoginName builds a parameterised count query that decides whether a login name is still
' free, optionally scoped to one target table. GetUserLogins loads the user-login rows that point
' at this login.
Imports eAgentur.clSQLQueryNew
Imports System.Data.Common
Imports System.Text
Partial Public Class clWebLogin
    Inherits clRowObjectsBase

    ''' <summary>
    ''' The literal "45" is the same table id used by the constructors, the Target-table checks and
    ''' the SQL in IsUniqueLoginName.
    ''' </summary>
    Public Overrides ReadOnly Property TableID() As String
        Get
            Return "45"
        End Get
    End Property


    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, strWLID As String, strOwner As String)
        MyBase.New(oDataBlock)
        ' Loads the row at construction; the first two constructors leave every property at its
        ' default until SetWeblogin is called.
        SetWeblogin(New clRowIdentifier(strWLID, strOwner, "45"))
    End Sub


    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        SetWeblogin(oRI)
    End Sub

    ''' <summary>
    ''' Takes an already queried row, so no extra query is made.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Left empty, so new instances keep the language defaults (Nothing, False).
    ''' </summary>
    Public Overrides Sub SetDefaults()

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Loginname
    ''' </summary>
    <FieldID("45804")>
    Public Property LoginName As String

    ''' <summary>
    ''' Passwort
    ''' </summary>
    <FieldID("45805")>
    Public Property Password As String

    ''' <summary>
    ''' Tabellen-ID Login
    ''' </summary>
    <FieldID("45803")>
    Public Property TargetTableID As String

    ''' <summary>
    ''' Target-Key
    ''' </summary>
    <FieldID("45807")>
    Public Property TargetKey As String

    ''' <summary>
    ''' The getter always builds an identifier, even when TargetKey is empty, using the WL table's
    ''' default owner and the table mapped from TargetTableID. The setter clears both fields on
    ''' Nothing.
    ''' </summary>
    Public Property Target As clRowIdentifier
        Get
            Return New clRowIdentifier(TargetKey, xtbl.WL.Table.DefaultOwner, TableMap(TargetTableID))
        End Get
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                TargetKey = Nothing
                TargetTableID = Nothing
            Else
                TargetKey = value.Key
                TargetTableID = value.Table.TableID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adresse
    ''' </summary>
    <FieldID("456B0")>
    Public Property AddressID As String

    ''' <summary>
    ''' Unlike Target, this returns Nothing for an empty AddressID; otherwise it builds an
    ''' identifier with this row's Owner on table "B0".
    ''' </summary>
    Public Property Address As clRowIdentifier
        Get
            If String.IsNullOrEmpty(AddressID) Then Return Nothing
            Return New clRowIdentifier(AddressID, Owner, "B0")
        End Get
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                AddressID = Nothing
            Else
                AddressID = value.Key
            End If
        End Set
    End Property

    ''' <summary>
    ''' Portal Domain
    ''' </summary>
    <FieldID("45801")>
    Public Property PortalDomain As String

    ''' <summary>
    ''' Gesperrt
    ''' </summary>
    <FieldID("45808")>
    Public Property WebLocked As Boolean

    ''' <summary>
    ''' Guest logins are excluded from the IsUniqueLoginName count, so a guest never blocks a name.
    ''' </summary>
    <FieldID("45816")>
    Public Property Guest As Boolean

    ''' <summary>
    ''' Impersonation For
    ''' </summary>
    <FieldID("45810")>
    Public Property ImpersonationFor As String
    ''' <summary>
    ''' Sprache
    ''' </summary>
    <FieldID("45606")>
    <Obsolete("use Locale instead")>
    Public Property Language As String


    ''' <summary>
    ''' Passwort neu setzen beim nächsten Anmelden
    ''' </summary>
    <FieldID("45809")>
    Public Property ForceChangePassword As Boolean

    ''' <summary>
    ''' Nur aktiv mit Token anmeldbar
    ''' </summary>
    <FieldID("45815")>
    Public Property ActivationRequired As Boolean

    ''' <summary>
    ''' 2-Fach Authentifizierung Methode
    ''' </summary>
    <FieldID("45811")>
    Public Property TwoFactorAuthMethod As String

    ''' <summary>
    ''' Parameter 2-Fach Authentifizierung
    ''' </summary>
    <FieldID("45812")>
    Public Property TwoFactorAuthParameter As String

    ''' <summary>
    ''' Bei der Anmeldung 2-Fach Authentifizierung benötigen
    ''' </summary>
    <FieldID("45813")>
    Public Property TwoFactorAuthLogin As Boolean

    ''' <summary>
    ''' 2-Fach Authentifizierung für Funktionen
    ''' </summary>
    <FieldID("45814")>
    Public Property TwoFactorAuthFunctions As String

    ''' <summary>
    ''' Zusaetzl. Token-Seed-Info
    ''' </summary>
    <FieldID("45899")>
    Public Property AdditionalTokenSeed As String

    ''' <summary>
    ''' Admin Account
    ''' </summary>
    <FieldID("45817")>
    Public Property AdminAccount As Boolean

#End Region

    ''' <summary>
    ''' Builds the identifier from the WL table object rather than the "45" literal, then loads
    ''' through the identifier overload.
    ''' </summary>
    Public Sub SetWeblogin(strWLID As String, strOwner As String)
        SetWeblogin(New clRowIdentifier(strWLID, strOwner, xtbl.WL.Table))
    End Sub


    Public Sub SetWeblogin(oRI As clRowIdentifier)
        SetWeblogin(DataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub SetWeblogin(oRow As clRowData)
        FillObject(oRow)
    End Sub

    ''' <summary>
    ''' Counts logins of the WL default owner that are not guests, have the same name and are not
    ''' excluded; the name is unique when that count is zero. Excluded are the login strIgnoreWLID,
    ''' logins at riIgnoreAddress, and logins of table 45 whose target key is strIgnoreWLID. This
    ''' lets an edited login, and logins that refer to it, keep their own name.
    ''' </summary>
    Public Shared Function IsUniqueLoginName(
                                            oDataBlock As clDataBlock,
                                            strLoginName As String,
                                    Optional strTargetLoginTableID As String = Nothing,
                                    Optional strIgnoreWLID As String = Nothing,
                                    Optional riIgnoreAddress As clRowIdentifier = Nothing) As Boolean

        ' Nothing is turned into an empty string so the ID and target-key filters always compare
        ' against a string.
        Dim ignoreWL = If(String.IsNullOrEmpty(strIgnoreWLID), "", strIgnoreWLID)

        Dim para As New List(Of DbParameter)
        para.Add(DBLayer.NewParameter("Loginname", strLoginName))

        ' Matches logins that target another login (target table "45") whose key is the ignored
        ' id.
        Dim ffInner As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        ffInner.AddSimplePart(FieldMap("45807").RealFieldName, ignoreWL)
        ffInner.AddSimplePart(FieldMap("45803").RealFieldName, "45")

        ' OR filter: a row is excluded if its own id matches, if its address matches, or if the
        ' inner target match holds.
        Dim fOuter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        fOuter.AddSimplePart(FieldMap("45000").RealFieldName, ignoreWL)
        If riIgnoreAddress IsNot Nothing Then
            fOuter.AddSimplePart(FieldMap("456B0").RealFieldName, riIgnoreAddress.Key)
        End If

        fOuter.Parts.Add(ffInner)

        Dim subselect As New clSQLQueryNew(xtbl.WL.Table, enSqlFlags.None)
        subselect.Fields.Add(FieldMap("45000").RealFieldName)
        subselect.Where.AddSimplePart(FieldMap("45999").RealFieldName, xtbl.WL.Table.DefaultOwner)
        subselect.Where.Parts.Add(fOuter)

        Dim strSql As New clSQLQueryNew(xtbl.WL.Table, enSqlFlags.None)
        strSql.Fields.Add(New clSQLQueryNew.clGroupFunctionField(FieldMap("45000").RealFieldName, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        strSql.Where.AddSimplePart(FieldMap("45999").RealFieldName, xtbl.WL.Table.DefaultOwner)
        strSql.Where.AddSimplePart(FieldMap("45816").RealFieldName, False)
        ' Case-insensitive match in which a null name counts as empty; for example, stored "Max"
        ' and input "max" collide and give a count of 1, so the method returns False.
        strSql.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("Lower(Coalesce(" & FieldMap("45804").RealFieldName & ", '')) = Lower(@Loginname)"))
        ' Keeps only rows whose id is not returned by the exclusion subselect.
        strSql.Where.Parts.Add(New clSQLQueryNew.clConditionNotIn(FieldMap("45000").RealFieldName, subselect))

        ' Scoping to one target table happens only when the configuration is present, does not
        ' demand uniqueness across all target tables, and a target table id was passed; otherwise
        ' the check spans every target table.
        If mdTools.IsNotEmpty(Settings.DBProps.MimevelOnlineAPIConfiguration.Value) Then
            Dim xpeConfig = clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.Value)
            If xpeConfig IsNot Nothing Then
                If Not xpeConfig.LoginTokens.TokenLoginNameIsUniqueForAllTargetTables AndAlso mdTools.IsNotEmpty(strTargetLoginTableID) Then
                    ' we have a unique loginname check for the target login table and not over all target login tables

                    Dim sbTablById As New StringBuilder()
                    para.Add(DBLayer.NewParameter("TargetLoginTableID", strTargetLoginTableID))
                    ' Effective target table: a row's own TargetTableID unless that is '45', in
                    ' which case it is the TargetTableID of the referenced login (same owner, id
                    ' equal to this row's TargetKey). Example: login A targets "B0"; login B has
                    ' TargetTableID "45" and TargetKey A, so B's effective table is "B0".
                    sbTablById.AppendLine($"@TargetLoginTableID = CASE WHEN {FieldMap("45803").RealFieldName} != '45' THEN {FieldMap("45803").RealFieldName}")
                    sbTablById.AppendLine($" ELSE (SELECT targetwl.{FieldMap("45803").RealFieldName}")
                    sbTablById.AppendLine($"		FROM {TableMap("45").SQLTableName} AS targetwl")
                    sbTablById.AppendLine($"		WHERE targetwl.{FieldMap("45999").RealFieldName} = {TableMap("45").SQLTableName}.{FieldMap("45999").RealFieldName}")
                    sbTablById.AppendLine($"			AND targetwl.{FieldMap("45000").RealFieldName} = {TableMap("45").SQLTableName}.{FieldMap("45807").RealFieldName}")
                    sbTablById.AppendLine($"			AND {TableMap("45").SQLTableName}.{FieldMap("45803").RealFieldName} = '45')")
                    sbTablById.AppendLine(" END")

                    strSql.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(sbTablById.ToString()))
                End If
            End If
        End If

        ' The count uses the DOMCount group function on the id field, and the collected parameters
        ' (@Loginname and, if added, @TargetLoginTableID) are passed with it.
        Return oDataBlock.GetDataEngine().GetIntFromQuery(strSql.GetSQL(), False, para.ToArray()) = 0

    End Function

    ''' <summary>
    ''' Reads UL rows whose field 44645 holds this login's key and whose owner equals this login's
    ''' owner. Each row is wrapped in a clUserLogin that shares this DataBlock; with no matches the
    ''' list is empty.
    ''' </summary>
    Public Function GetUserLogins(Optional sortFields As IEnumerable(Of clSQLQueryNew.clSortList.clSortListEntry) = Nothing) As List(Of clUserLogin)
        Dim q As New clSQLQueryNew(xtbl.UL.Table, enSqlFlags.None)
        q.Where.AddSimplePart(FieldMap("44645").RealFieldName, Me.Identifier.Key)
        q.Where.AddSimplePart(FieldMap("44999").RealFieldName, Me.Owner)
        ' The default order is field 44903, then the id field 44000. Supplied sortFields replace
        ' that order entirely rather than adding to it.
        If sortFields Is Nothing Then
            q.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap("44903").RealFieldName))
            q.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap("44000").RealFieldName))
        Else
            q.Sort.AddRange(sortFields)
        End If
        Dim l As New List(Of clUserLogin)
        For Each r As clRowData In Me.DataBlock.GetDataEngine().GetRowDataList(q.GetSQL())
            l.Add(New clUserLogin(Me.DataBlock, r))
        Next
        Return l
    End Function

End Class
