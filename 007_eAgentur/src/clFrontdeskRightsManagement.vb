Option Strict On
Option Explicit On

Imports eAgentur.Tools.ALogger
Imports eAgentur.xtbl.EA
Imports mimevel.common.Exceptions

''' <summary>
''' Provides functionality to manage frontdesk rights for specific target objects.
''' </summary>
Public Class clFrontdeskRightsManagement
    Private Const cstrKdPortal As String = "kdportal"
    Private Const cstrVpPortal As String = "vpportal"
    Private Const cstrKdAndVpPortal As String = "kdportal+vpportal"
    Private Const cstrKdOrVpPortal As String = "kdportal|vpportal"

    ''' <summary>
    ''' Stores information on <see cref="clFrontdeskRight"/> entries that are applied to a target.
    ''' </summary>
    Public Class clAppliedFrontdeskRightInfo
        ''' <summary>
        ''' The access level assigned to the target. 
        ''' </summary>
        Public AccessLevel As clFrontdeskRight.enFrontdeskAccessLevel

        ''' <summary>
        ''' Source supplying the access level.
        ''' </summary>
        Public Source As clFrontdeskRight.enFrontdeskRightSource
    End Class

    ''' <summary>
    ''' Gets all applied <see cref="clFrontdeskRight"/> entries for a target.
    ''' </summary>
    ''' <param name="oWebLoginRow">Web login row to determin target and applied permissions</param>
    ''' <param name="strRequestDomain">Domain to determin the active set of applied permissions. Defaults to web login domain.</param>
    Public Shared Function GetRights(oWebLoginRow As clRowData, strRequestDomain As String) As Dictionary(Of String, clAppliedFrontdeskRightInfo)

        ' The key uses the raw request domain. An empty domain and the login's own domain
        ' therefore get separate entries even when they resolve to the same portal. Entries
        ' live for one day (86,400,000 ms).
        Return SessionInfo.DataBlock.Cache.GetCacheEntryOrCreate(Of Dictionary(Of String, clAppliedFrontdeskRightInfo))(
            $"get_frontdesk_rights/{oWebLoginRow.WebFullID}/{strRequestDomain}",
            {"47", "48", "93"},
            CInt(TimeSpan.FromDays(1).TotalMilliseconds),
            Function()
                'This method is essentially the sql-counterpart of "GetFrontdeskRight()". If you change this method you should also check
                '   wether the same logic should be applied to "GetFrontdeskRight()", too!

                If (oWebLoginRow.TableID <> "45") OrElse Not oWebLoginRow.FieldData(enFields.FRONTDESKRIGHTS_WEBLOGIN_TARGET_TABLE, Nothing).ValueString.IsAnyOf({enTabs.KUNDE, enTabs.VERSPRECHEN}) Then
                    ' Only a web login row whose target table is customer or promise can have
                    ' rights resolved.
                    Throw New MimevelException($"Invalid Parameter for the variable {NameOf(oWebLoginRow)} specified. Only a WL row with target table {enTabs.KUNDE} or {enTabs.VERSPRECHEN} is allowed.")
                End If

                ' strRequestDomain has priority of all other options!
                If mdTools.IsEmpty(strRequestDomain) Then strRequestDomain = oWebLoginRow.FieldData(enFields.WEBLOGIN_WEB_DOMAIN, Nothing).ValueString

                'Get all portaltypes the webdomain has active and is allowed to access
                Dim oPortaltypes As New HashSet(Of String)
                ' This is reached only when neither the parameter nor the login's own domain
                ' is set. The portal then follows the login's target table.
                If mdTools.IsEmpty(strRequestDomain) Then
                    'strRequestDomain is not set (from web login or as parameter)
                    ' => For Creditline-Web-Login: Full Access
                    ' => For Frontdata-Web-Login: User have still the side restriction, so we set the access to the particular portaltype!
                    If oWebLoginRow.FieldData(enFields.FRONTDESKRIGHTS_WEBLOGIN_TARGET_TABLE, Nothing).ValueString = enTabs.KUNDE Then
                        oPortaltypes.Add(cstrKdPortal)
                    ElseIf oWebLoginRow.FieldData(enFields.FRONTDESKRIGHTS_WEBLOGIN_TARGET_TABLE, Nothing).ValueString = enTabs.VERSPRECHEN Then
                        oPortaltypes.Add(cstrVpPortal)
                    End If
                Else
                    'strRequestDomain is set
                    ' => Get the respective portaltype for the domain and ensure that the user can have access to this portal
                    ' => This ensures that the user can not access the portal over a request-parameter, s/he does not have access to.
                    Dim strCurrentDomainWithoutProtocol As String = New UriBuilder(strRequestDomain).Host

                    ' Only the hosts are compared, case-insensitively, so the scheme, port and
                    ' path of either URL do not matter. UriBuilder also accepts a bare host
                    ' without a scheme.
                    Dim oSetting = clSettings.clWebSettings.GetWebSettingsOfCategory("FrontendURL").Find(Function(setting As clSettings.clWebSetting) New UriBuilder(setting.GetSetting("PortalURL")).Host.EqualsCI(strCurrentDomainWithoutProtocol))

                    ' Each domain contributes exactly one portal type, taken from the matching
                    ' setting's PortalType entry.
                    oPortaltypes.Add(oSetting.colSettings.Find(Function(x) x.Key = "PortalType").Value)
                End If

                ' A combined portal expands to {kdportal+vpportal, kdportal, vpportal,
                ' kdportal|vpportal}. A single kdportal becomes {kdportal, kdportal|vpportal}.
                ' Any other portal type stays as it is.
                If oPortaltypes.Contains(cstrKdAndVpPortal) Then
                    'The supermarket portal is the supserset of the kdportal and vpportal.
                    ' Therefore we need to add cstrKdOrVpPortal as well
                    oPortaltypes.UnionWith({cstrKdPortal, cstrVpPortal, cstrKdOrVpPortal})
                ElseIf oPortaltypes.Contains(cstrKdPortal) OrElse oPortaltypes.Contains(cstrVpPortal) Then
                    'If one of the kunde diocese specific portals is used, firstly check the cstrKdOrVpPortal right for backwards compatibility.
                    oPortaltypes.UnionWith({cstrKdOrVpPortal})
                End If

                ' This restricts the result to rights active for the portal types collected
                ' above.
                Dim oAvailiableRights = clFrontdeskRight.GetActiveRights(oPortaltypes.ToList)

                'The rightname needs to be corrected to fit to  the column names of the union functions.
                ' To ensure this we using aliasses
                Dim oWebLoginRights As New clSQLQueryNew(xtbl.FM.Table, enSqlFlags.None)
                ' All three selects must list the same columns in the same order, because
                ' UNION ALL matches columns by position. The aliases give the outer query and
                ' the row reader stable names.
                oWebLoginRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_RIGHTNAME), "RightName"))
                oWebLoginRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_TARGET_KEY), "TargetKey"))
                oWebLoginRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_TARGET_TABLE), "TargetTable"))
                oWebLoginRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_ACTION_FLAGS), "ActionFlags"))
                ' Priority is the source enum value as a constant column. It is later used
                ' both for ordering and as the Source of the result.
                oWebLoginRights.Fields.Add(New clSQLQueryNew.clConstantField(MakeInt(clFrontdeskRight.enFrontdeskRightSource.Weblogin).ToString, "Priority"))
                oWebLoginRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTS_TARGET_KEY, oWebLoginRow.Key)
                oWebLoginRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTS_TARGET_TABLE, enTabs.WEBLOGIN)

                Dim oUserDefaultRights As New clSQLQueryNew(xtbl.FM.Table, enSqlFlags.None)
                oUserDefaultRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_RIGHTNAME), "RightName"))
                oUserDefaultRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_TARGET_KEY), "TargetKey"))
                oUserDefaultRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_TARGET_TABLE), "TargetTable"))
                oUserDefaultRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTS_ACTION_FLAGS), "ActionFlags"))
                oUserDefaultRights.Fields.Add(New clSQLQueryNew.clConstantField(MakeInt(clFrontdeskRight.enFrontdeskRightSource.UserDefault).ToString, "Priority"))
                oUserDefaultRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTS_TARGET_KEY, oWebLoginRow.FieldData(enFields.WEBLOGIN_USER_KEY, Nothing).ValueString)
                oUserDefaultRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTS_TARGET_TABLE, oWebLoginRow.FieldData(enFields.FRONTDESKRIGHTS_WEBLOGIN_TARGET_TABLE, Nothing).ValueString)
                ' This limits user defaults to the two target tables that the check at the top
                ' allows.
                oUserDefaultRights.Where.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap(enFields.FRONTDESKRIGHTS_TARGET_TABLE), New Object() {enTabs.KUNDE, enTabs.VERSPRECHEN}))

                Dim oGlobalDefaultRights As New clSQLQueryNew(xtbl.FR.Table, enSqlFlags.None)
                oGlobalDefaultRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap(enFields.FRONTDESKRIGHTSTYPES_RIGHTNAME), "RightName"))
                ' The global defaults have no target, so NULL constants keep the column count
                ' equal to the other two selects.
                oGlobalDefaultRights.Fields.Add(New clSQLQueryNew.clConstantField("NULL", "TargetKey"))
                oGlobalDefaultRights.Fields.Add(New clSQLQueryNew.clConstantField("NULL", "TargetTable"))
                oGlobalDefaultRights.Fields.Add(New clSQLQueryNew.clAdvancedField(FieldMap("47802"), "ActionFlags"))
                oGlobalDefaultRights.Fields.Add(New clSQLQueryNew.clConstantField(MakeInt(clFrontdeskRight.enFrontdeskRightSource.GlobalDefault).ToString, "Priority"))
                ' Only right types flagged as standard rights count as global defaults.
                oGlobalDefaultRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTSTYPES_STANDARDRECHT, True)

                Dim strSql As New System.Text.StringBuilder
                strSql.AppendLine("SELECT * FROM (")
                strSql.AppendLine(oWebLoginRights.GetSQL())
                strSql.AppendLine("UNION ALL")
                strSql.AppendLine(oUserDefaultRights.GetSQL())
                strSql.AppendLine("UNION ALL")
                strSql.AppendLine(oGlobalDefaultRights.GetSQL())
                strSql.AppendLine(") data")
                ' This relies on Weblogin having a higher source value than UserDefault, and
                ' UserDefault a higher one than GlobalDefault. Rows with equal priority come
                ' back in no defined order.
                strSql.AppendLine("ORDER BY Priority DESC")

                'The union takes always the first entry and therefore the weblogin right
                Dim oFinalRights As New Dictionary(Of String, clAppliedFrontdeskRightInfo)

                For Each oRow As DataRow In SessionInfo.DataBlock.DataEngine.GetDataTableFromQuery(strSql.ToString, True, Nothing, -1).Rows
                    Dim stRight As String = MakeText(oRow("RightName"))
                    ' Rights that are not active for the collected portal types are dropped
                    ' regardless of their source.
                    If Not oAvailiableRights.Contains(stRight) Then
                        Continue For
                    End If
                    ' TryAdd keeps the first row per right name, so with the DESC ordering the
                    ' highest source wins. For example, a weblogin row with Read and a global
                    ' default with Read and Write yields Read with source Weblogin.
                    oFinalRights.TryAdd(stRight, New clAppliedFrontdeskRightInfo() With {
                        .AccessLevel = CType(MakeInt(oRow("ActionFlags")), clFrontdeskRight.enFrontdeskAccessLevel),
                        .Source = CType(MakeInt(oRow("Priority")), clFrontdeskRight.enFrontdeskRightSource)
                    })
                Next

                Return oFinalRights
            End Function
        )
    End Function

    ''' <summary>
    ''' Represents changes applied to a specific FrontDeskRight, including its assigned access level.
    ''' This class is used to track modifications or updates made to frontdesk rights for a target.
    ''' </summary>
    Public Class clFrontdeskRightChanges
        ''' <summary>
        ''' Gets or sets the access level associated with a specific frontdesk right.
        ''' Represents the enumeration `clFrontdeskRight.enFrontdeskAccessLevel`,
        ''' which defines different access levels that can be applied to rights.
        ''' </summary>
        Public Property AccessLevel As clFrontdeskRight.enFrontdeskAccessLevel

        ''' <summary>
        ''' Gets or sets the name of the right associated with the change in access level.
        ''' </summary>
        Public Property Right As String
    End Class

    ''' <summary>
    ''' Updates the frontdesk rights mappings for a specific target by applying the given changes. 
    ''' It ensures that the accessibility rights, such as read and write permissions, are aligned 
    ''' with the submitted changes, while validating that unsupported rights or invalid targets are excluded.
    ''' </summary>
    ''' <param name="oDataBlock">The data block used to interact with the database.</param>
    ''' <param name="oTarget">The target row identifier for which the rights mappings are to be updated.</param>
    ''' <param name="oChanges">A list of changes representing the updates to be applied to the rights.</param>
    ''' <exception cref="MimevelException">Thrown when an invalid target is specified, 
    ''' or when a submitted right is not active.</exception>
    Public Shared Sub UpdateRights(oDataBlock As clDataBlock, oTarget As clRowIdentifier, oChanges As List(Of clFrontdeskRightChanges))
        ' Setting are only allowed, when they are different from the underlying global/user/weblogin default
        ' This means removing rights is not possible => changes is not allowed
        ' However default access levels might be setted lower

        ' Null check: Ensure the target is not null
        If oTarget Is Nothing Then Throw New ArgumentNullException(NameOf(oTarget))

        ' An empty list still runs the loop below and removes every stored right of the
        ' target. Only Nothing skips the whole update, including the target check.
        If oChanges IsNot Nothing Then
            ' Ensure that read permission is granted if write is specified without read
            For Each oChange In oChanges
                ' Write implies Read. The caller's change objects are modified in place.
                If oChange.AccessLevel.HasFlag(clFrontdeskRight.enFrontdeskAccessLevel.Write) AndAlso Not oChange.AccessLevel.HasFlag(clFrontdeskRight.enFrontdeskAccessLevel.Read) Then
                    oChange.AccessLevel = oChange.AccessLevel Or clFrontdeskRight.enFrontdeskAccessLevel.Read
                End If
            Next

            ' Ensure that only valid targets are allowed
            Dim validTargets As New HashSet(Of String) From {enTabs.KUNDE, enTabs.VERSPRECHEN, enTabs.WEBLOGIN}
            ' Rights can be stored directly on a customer, a promise or a web login.
            If Not validTargets.Contains(oTarget.TableID) Then
                Throw New MimevelException($"Invalid Parameter for the variable {NameOf(oTarget)} specified. Only a {NameOf(clRowIdentifier)} with TableID {String.Join(", ", validTargets)} is allowed.")
            End If

            ' Check if all submitted rights are active
            Dim oActiveRights = clFrontdeskRight.GetActiveRights(New List(Of String) From {cstrKdPortal, cstrVpPortal, cstrKdAndVpPortal, cstrKdOrVpPortal})
            ' Rights are checked against all portal types at once, so a right active in any
            ' portal passes. An empty change list always passes.
            If Not oActiveRights.IsSupersetOf(oChanges.Select(Function(change) change.Right)) Then
                Throw New MimevelException("At lease one submitted right is currently not active.")
            End If

            Dim oNewRights As New List(Of clRowData)
            Dim oChangedRights As New List(Of clRowData)
            ' Stored rights with no matching change are collected here for deletion.
            Dim oRemovedRights As New List(Of clRowData)
            ' This holds every right name already stored for the target, so that the loop
            ' below creates rows only for new names.
            Dim oFoundRights As New HashSet(Of String)
            Dim oCurrentRights As New clSQLQueryNew(xtbl.FM.Table, enSqlFlags.None)

            oCurrentRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTS_TARGET_KEY, oTarget.Key)
            oCurrentRights.Where.AddSimplePart(enFields.FRONTDESKRIGHTS_TARGET_TABLE, oTarget.TableID)

            'Loop through all current rights
            For Each oCurrentRight In oCurrentRights.GetRowDataList(oDataBlock)
                'Check whether there is a change to that right
                Dim strRightName As String = oCurrentRight.FieldData(enFields.FRONTDESKRIGHTS_RIGHTNAME, Nothing).ValueString
                ' If several changes share a right name, only the first is applied to an
                ' existing row.
                Dim oChange = oChanges.Find(Function(x) x.Right = strRightName)
                If oChange IsNot Nothing Then
                    ' If there is a change, ensure that the value is different from the supposed new default
                    If oChange.AccessLevel <> oCurrentRight.FieldData(enFields.FRONTDESKRIGHTS_ACTION_FLAGS, Nothing).ValueInteger Then
                        ' If the value is different from the supposed new default, update the value
                        oCurrentRight.SetFieldData(enFields.FRONTDESKRIGHTS_ACTION_FLAGS, oChange.AccessLevel, False)
                        ' The row already carries the new flags, so the bulk save below writes
                        ' it as it is.
                        oChangedRights.Add(oCurrentRight)
                    End If
                Else
                    ' If there is no change, remove the right
                    oRemovedRights.Add(oCurrentRight)
                End If
                'Mark the right as existing
                oFoundRights.Add(strRightName)
            Next

            ' Each change whose right is not yet stored gets a new mapping row for the target.
            For Each oChange In oChanges
                'Look for the changes in oFoundRights and create non-existing right-mappings
                If Not oFoundRights.Contains(oChange.Right) Then
                    Dim oNewRight As New clFrontdeskRightMapping(oDataBlock, clRowData.GetRowForAddNew(oDataBlock, xtbl.FM.Table, Nothing))
                    oNewRight.Target = oTarget
                    oNewRight.Right = oChange.Right
                    oNewRight.ActionFlags = oChange.AccessLevel
                    ' The mapping's properties must be written into the row before it is
                    ' collected, or the bulk save would store an empty row.
                    oNewRight.FillRowFromProperties()
                    oNewRights.Add(oNewRight.Row)
                End If
            Next

            ' New, changed and removed rows are queued in one bulk and written by a single
            ' Save call.
            Dim oSaveOrDeleteBulk As New clRowObjectsBulk
            oNewRights.ForEach(Sub(x) x.SaveBulk(oSaveOrDeleteBulk))
            oChangedRights.ForEach(Sub(x) x.SaveBulk(oSaveOrDeleteBulk))
            oRemovedRights.ForEach(Sub(x) x.DeleteBulk(oSaveOrDeleteBulk))
            oSaveOrDeleteBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
        End If
    End Sub
End Class
