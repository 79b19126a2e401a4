' Installs, updates, compares and deletes app packages fetched from an npm-style package registry,
' and records each installed package as a row that points at a target configuration row (key,
' owner and table in fields 9W803, 9W804 and 9W805). An install starts in InstallUpdatePackage or
' InstallUpdateApp. GetChangedPackagesList walks the dependency tree breadth-first and picks out
' packages that are new or outdated, and DoInstallUpdatePackage unpacks each package archive and
' turns its XML into a target row. All rows are then saved in one bulk operation. The outcome is
' collected in moProcessedPackages, which is reset at the start of each run. Version lookups and
' dependency lists are cached in instance fields, so the registry is not queried twice for the
' same package version.
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports eAgentur.Erics.Domain
Imports ICSharpCode.SharpZipLib.Tar
Imports Microsoft.Extensions.Logging
Imports mimevel
Imports mimevel.apiclient.gitlab
Imports mimevel.apiclient.gitlab.package
Imports mimevel.apiclient.gitlab.package.model
Imports mimevel.apiclient.gitlab.package.npm
Imports mimevel.common.Exceptions

Public Class clPackageManagementService
   Inherits clManagedClass

   ''' <summary>
   ''' Name given to the registry web setting built in InitClient.
   ''' </summary>
   Private Const MIMEVEL_PACKAGES As String = "MIMEVEL_PACKAGES"
   ''' <summary>
   ''' Marks a package with no real installed version. A package row that is not stored yet gets
   ''' this value. A latest-version lookup that finds nothing usable also returns it.
   ''' </summary>
   Private Const DEFAULT_VERSION As String = "1.0.0"

   ''' <summary>
   ''' Result of one install or update run. Each list holds package keys, and AddToList keeps every
   ''' list free of duplicates.
   ''' </summary>
   Public Class clProcessedPackages
      Public Property Installed As New List(Of String)
      Public Property Updated As New List(Of String)
      Public Property Unchanged As New List(Of String)
      Public Property Deleted As New List(Of String)
   End Class

   ''' <summary>
   ''' Configuration XML of a target row, once as stored locally and once as shipped in the registry
   ''' package, so the two can be compared.
   ''' </summary>
   Public Class clCompareResult
      Public Property Local As String
      Public Property Server As String
   End Class

   ''' <summary>
   ''' Replaced by DoOperations and GetChangedPackagesListForApp at the start of each run. Results
   ''' therefore describe only the most recent run on this instance.
   ''' </summary>
   Private moProcessedPackages As New clProcessedPackages

   ''' <summary>
   ''' Cache of dependency names per package key and version. It is concurrent because the DeleteApp
   ''' tasks call GetPackageDependencies in parallel.
   ''' </summary>
   Private ReadOnly mcolPkgVersionDependencies As New Concurrent.ConcurrentDictionary(Of String, Concurrent.ConcurrentDictionary(Of Version, List(Of String)))
   ''' <summary>
   ''' Installed packages keyed by target row. GetInstalledPackages fills it on first use, and
   ''' CheckPackageTargetRow adds or replaces entries, so later packages in the same run see rows
   ''' added earlier.
   ''' </summary>
   Private ReadOnly mcolInstalledPackagesByTarget As New Dictionary(Of clRowIdentifier, clInstalledPackage)

   <Obsolete("use constructor without settingname")>
   Public Sub New(oDataBlock As clDataBlock, strSettingName As String)
      ' Delegates to the single-argument constructor, so it also connects to the registry.
      Me.New(oDataBlock)
   End Sub

   Public Sub New(oDataBlock As clDataBlock)
      MyBase.New(oDataBlock)

      ' Runs in the constructor, so creating the service throws when the license carries no
      ' package URL or key.
      InitClient()
   End Sub

   Private moClient As GitLabClient

   ''' <summary>
   ''' Builds the registry client from the license data. It does this only while moClient is still
   ''' Nothing.
   ''' </summary>
   Private Sub InitClient()
      If moClient Is Nothing Then
         Dim oLicense As mdLicense.LicenseDataClient = mdLicense.GetLicenseData()
         Dim oAppHubSetting As clSettings.clWebSetting
         If IsNotEmpty(oLicense.PackageApiUrl) AndAlso IsNotEmpty(oLicense.PackageApiKey) Then
            oAppHubSetting = New clSettings.clWebSetting("GitLab")
            oAppHubSetting.SetSetting("url", oLicense.PackageApiUrl)
            oAppHubSetting.SetSetting("key", oLicense.PackageApiKey)
            oAppHubSetting.SetSetting("project", "242")
            oAppHubSetting.Name = MIMEVEL_PACKAGES

            ' The setting carries the license's URL and key plus a fixed project value, and the
            ' REST client factory builds the registry client from it.
            moClient = mdRestClients.GetRestClient(Of GitLabClient)(oAppHubSetting)
         Else
            Dim strMessage As String
            strMessage = _T("Es wurde keine Lizenz für das Package-Management gefunden.")
            Trace(LogLevel.Error, "clPackageManagementService.InitClient", strMessage)
            Throw New MimevelException(strMessage)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Checks the app against the catalog, adds the "app_" prefix to the key if it is missing, and
   ''' installs or updates the package with its dependencies.
   ''' </summary>
   Public Function InstallUpdateApp(strPackageKey As String, strPackageOwner As String, Optional oProgress As clProgressCallback = Nothing) As clProcessedPackages
      Dim strPkgKey As String
      Dim strMessage As String = String.Empty

      ' An invalid app throws with the message IsValidApp filled in, so nothing is fetched or
      ' saved.
      If IsValidApp(strPackageKey, strMessage) Then
         strPkgKey = CheckAppPackageKey(strPackageKey)

         InstallUpdateApp = InstallUpdatePackage(strPkgKey, strPackageOwner, oProgress)
      Else
         Throw New MimevelException(strMessage)
      End If
   End Function

   ''' <summary>
   ''' Reinstalls an app by passing bForceInstall as True. Every dependency is then taken from the
   ''' latest version instead of comparing old and new lists, and customized target rows are updated
   ''' instead of rejected.
   ''' </summary>
   Public Function ResetInstalledApp(strAppName As String, Optional oProgress As clProgressCallback = Nothing) As clProcessedPackages
      Dim strPkgKey As String
      Dim strMessage As String = String.Empty

      If IsValidApp(strAppName, strMessage) Then
         strPkgKey = CheckAppPackageKey(strAppName)

         ResetInstalledApp = InstallUpdatePackage(strPkgKey, "", oProgress, True)
      Else
         Throw New MimevelException(strMessage)
      End If
   End Function

   ''' <summary>
   ''' Deletes an app package together with the dependencies that no other installed app needs, plus
   ''' the target rows those packages point at. It returns the identifiers of every deleted row. All
   ''' deletions are collected in one bulk and saved at the end.
   ''' </summary>
   Public Function DeleteApp(strAppName As String, Optional strPackageOwner As String = "", Optional oProgress As clProgressCallback = Nothing) As List(Of clRowIdentifier)
      Dim strPkgKey As String
      Dim dicInstalledPackages As Dictionary(Of String, clRowData)

      Dim oDeletedPackagesOwnerTarget As New Dictionary(Of String, List(Of clRowIdentifier))
      Dim lDeletedPackages As New List(Of clRowIdentifier)

      Dim strMessage As String = String.Empty

      Dim oBulkSave As clRowObjectsBulk = Nothing
      Dim strTargetTable As String

      Dim dicDependantPackages As Dictionary(Of String, List(Of String))
      Dim lPkgsToDelete As List(Of String)

      Dim oProgressSubTask As clProgressCallback = Nothing
      Dim intStep As Integer = 1

      ' The sub-progress has four steps: list the installed packages, find references, delete the
      ' package rows, and delete the target rows.
      If Not oProgress Is Nothing Then
         oProgressSubTask = oProgress.SubProgress(1, "")
         oProgressSubTask.ProgressMax = 4

         oProgressSubTask.Message = _TF("- Löschschritt {0} von {1}: Es wird die Liste der installierten Pakete erstellt.", intStep, oProgressSubTask.ProgressMax)
      End If

      If IsValidApp(strAppName, strMessage) Then
         ' With no owner given, the default owner of the package table is used, and only packages
         ' of that owner are considered.
         If IsEmpty(strPackageOwner) Then
            strPackageOwner = xtbl.XX.Table.DefaultOwner()
         End If

         strPkgKey = CheckAppPackageKey(strAppName)

         dicDependantPackages = New Dictionary(Of String, List(Of String))

         Dim oSQL As New clSQLQueryNew(xtbl.XX.Table, enSqlFlags.None)
         oSQL.Where.AddSimplePart("9W999", strPackageOwner)
         ' All package rows of the owner, keyed by package key. Dependency lookups below read each
         ' package's installed version from field 9W800 of these rows.
         dicInstalledPackages = oSQL.GetRows(DataBlock).ToDictionary(Function(oRow) oRow.Key, Function(oRow) oRow)

         If dicInstalledPackages.Count = 0 Then
            Throw New MimevelException(_T("Es ist keine App installiert."))
         End If

         If Not dicInstalledPackages.ContainsKey(strPkgKey) Then
            Throw New MimevelException(_TF("Die App {0} ist nicht über das PackageManagement installiert.", strAppName))
         End If

         Dim lExec As New List(Of System.Threading.Tasks.Task)

         ' For every installed app, a breadth-first search collects the full set of transitive
         ' dependencies. Each app runs in its own task.
         For Each oAppKvp In dicInstalledPackages.Where(Function(oKvp) oKvp.Key.StartsWith("app_"))
            dicDependantPackages.Add(oAppKvp.Key, New List(Of String))

            Dim queue As New Queue(Of String)
            queue.Enqueue(oAppKvp.Key)

            lExec.Add(Task.Run(Sub()
                                  Dim curr As String
                                  While queue.Count > 0
                                     curr = queue.Dequeue()

                                     ' The Contains check keeps each dependency from being queued
                                     ' twice, so dependency cycles still end.
                                     For Each dependant In GetPackageDependencies(curr, New Version(dicInstalledPackages(curr).FieldData("9W800").ValueString))
                                        If Not dicDependantPackages(oAppKvp.Key).Contains(dependant) Then
                                           dicDependantPackages(oAppKvp.Key).Add(dependant)
                                           queue.Enqueue(dependant)
                                        End If
                                     Next
                                  End While
                               End Sub))
         Next

         ' All dependency sets must be complete before shared packages can be filtered out in the
         ' next step.
         System.Threading.Tasks.Task.WaitAll(lExec.ToArray)

         intStep += 1
         If Not oProgress Is Nothing Then
            oProgressSubTask.Increment(1, _TF("- Löschschritt {0} von {1}: Es wird nach Referenzen für die zu löschenden Pakete gesucht.", intStep, oProgressSubTask.ProgressMax))
         End If

         lPkgsToDelete = New List(Of String)
         lPkgsToDelete.Add(strPkgKey)
         lPkgsToDelete.AddRange(dicDependantPackages(strPkgKey))

         ' Keeps a dependency only if no other app's set contains it. Example: app_x needs {p, q}
         ' and app_y needs {q}; deleting app_x removes app_x and p but keeps q.
         For Each strPkgToBeDeleted As String In dicDependantPackages(strPkgKey)
            For Each otherPkg In dicDependantPackages
               If Not otherPkg.Key.Equals(strPkgKey) AndAlso otherPkg.Value.Contains(strPkgToBeDeleted) Then
                  lPkgsToDelete.Remove(strPkgToBeDeleted)
                  Exit For
               End If
            Next
         Next

         intStep += 1
         If Not oProgress Is Nothing Then
            oProgressSubTask.Increment(1, _TF("- Löschschritt {0} von {1}: Die Paketdatensätze werden gelöscht.", intStep, oProgressSubTask.ProgressMax))
         End If

         oBulkSave = New clRowObjectsBulk
         ' Groups the target identifiers by target table (field 9W805) so that each table needs
         ' only one query. Each package row is deleted in bulk right away.
         For Each strPkg In lPkgsToDelete
            strTargetTable = dicInstalledPackages(strPkg).FieldData("9W805").ValueString

            oDeletedPackagesOwnerTarget.TryAdd(strTargetTable, New List(Of clRowIdentifier))
            oDeletedPackagesOwnerTarget(strTargetTable).Add(New clRowIdentifier(dicInstalledPackages(strPkg).FieldData("9W803").ValueString, dicInstalledPackages(strPkg).FieldData("9W804").ValueString, strTargetTable))

            dicInstalledPackages(strPkg).DeleteBulk(oBulkSave)
            lDeletedPackages.Add(dicInstalledPackages(strPkg).Identifier)
         Next
         intStep += 1
         oProgressSubTask?.Increment(1, _TF("- Löschschritt {0} von {1}: Die Targetdatensätze werden gelöscht.", intStep, oProgressSubTask.ProgressMax))

         ' For each target table, one query joins its key/owner pairs with OR, each pair being an
         ' AND clause. The rows it finds are deleted in bulk.
         For Each oKvp In oDeletedPackagesOwnerTarget
            Dim oMapEntry As mdFieldmap.TableMap.Entry = TableMap(oKvp.Key)
            Dim oSubSql As New clSQLQueryNew(oMapEntry, enSqlFlags.None)
            oSubSql.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            oKvp.Value.ForEach(Sub(oRow)
                                  Dim oSqlClause As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                                  oSqlClause.AddSimplePart(oMapEntry.KeyField.FieldID, oRow.Key)
                                  oSqlClause.AddSimplePart(oMapEntry.OwnerField.FieldID, oRow.Owner)

                                  oSubSql.Where.Parts.Add(oSqlClause)
                               End Sub)

            For Each oRow In oSubSql.GetRows(DataBlock)
               oRow.DeleteBulk(oBulkSave)
               lDeletedPackages.Add(oRow.Identifier)
            Next
         Next

         oProgressSubTask?.Increment(1)
      Else
         Throw New MimevelException(strMessage)
      End If
      oProgressSubTask?.Done(True)

      ' Nothing is written before this point. Both package and target deletions are saved
      ' together.
      oBulkSave.Save(DataBlock)
      DeleteApp = lDeletedPackages
   End Function

   ''' <summary>
   ''' Removes the "app_" prefix so the name can be matched against the app catalog. It returns
   ''' False with a message if the app is missing from the catalog or not compatible with the
   ''' running software version.
   ''' </summary>
   Public Function IsValidApp(strAppName As String, ByRef strMessage As String) As Boolean
      Dim strPkgKey As String

      If strAppName.StartsWith("app_") Then
         strPkgKey = strAppName.Replace("app_", "")
      Else
         strPkgKey = strAppName
      End If

      If clAppCatalog.GetAppsCatalogData(False).Find(Function(oApp) oApp.Name = strPkgKey) Is Nothing Then
         strMessage = String.Format("The '{0}' app is not in the app catalog.", strPkgKey)
         Trace(LogLevel.Debug, "clPackageManagementService.IsValidApp", strMessage)

         Return False
      ElseIf Not clAppCatalog.IsAppCompatible(clAppCatalog.GetAppsCatalogData(False).Find(Function(oApp) oApp.Name = strPkgKey)) Then
         strMessage = String.Format("The '{0}' app is not valid for installation on this '{1}' software version", strPkgKey, SoftwareCoreVersion)
         Trace(LogLevel.Debug, "clPackageManagementService.IsValidApp", strMessage)

         Return False
      End If

      Return True
   End Function

   ''' <summary>
   ''' An empty key returns the current result object without doing anything. Otherwise the
   ''' installed-package cache is loaded once, and DoOperations runs the install and resets the
   ''' result.
   ''' </summary>
   Public Function InstallUpdatePackage(strPackageKey As String, strPackageOwner As String, Optional oProgress As clProgressCallback = Nothing, Optional bForceInstall As Boolean = False) As clProcessedPackages
      Dim oPackage As clPackage

      If IsEmpty(strPackageKey) Then
         Trace(LogLevel.Warning, "clPackageManagementService.InstallUpdatePackage", _T("Paket ID darf nicht leer sein"))
         Return moProcessedPackages
      Else
         oPackage = GetPackageObject(strPackageKey)

         ' A package row that is not stored yet (status other than enReady) counts as not
         ' installed. It gets version 1.0.0, which later makes every dependency come from the
         ' latest registry version. The given owner, if any, is also applied.
         If oPackage.Row.Status <> clRowData.enRowStatus.enReady Then
            oPackage.PackageVersion = DEFAULT_VERSION
            If IsNotEmpty(strPackageOwner) Then
               oPackage.Owner = strPackageOwner
            End If
         End If

         If mcolInstalledPackagesByTarget.Count = 0 Then
            GetInstalledPackages()
         End If

         DoOperations(oPackage, oProgress, bForceInstall)

         Return moProcessedPackages
      End If
   End Function

   ''' <summary>
   ''' Fills mcolInstalledPackagesByTarget for target tables "91" and "90". Per table, the package
   ''' table is inner-joined with the target table on key and owner, and the target's version field
   ''' is selected under the alias "Version". The per-table queries are combined with UNION into one
   ''' statement.
   ''' </summary>
   Private Sub GetInstalledPackages()
      Dim colTableIDs As New List(Of String)(New String() {"91", "90"})
      Dim sql As New System.Text.StringBuilder

      colTableIDs.ForEach(
         Sub(strTableID)
            Dim oTableMapEntry As mdFieldmap.TableMap.Entry = DataBlock.TableMap(strTableID)
            Dim oSql As New clSQLQueryNew(xtbl.XX.Table, enSqlFlags.None)
            oSql.Fields.AddRange(New String() {"9W000", "9W805", "9W804", "9W803"})
            oSql.Fields.Add(New clSQLQueryNew.clAdvancedField(oTableMapEntry.VersionField, "Version"))
            oSql.From.AddTable(oTableMapEntry, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry(oTableMapEntry.TableID, "9W", oTableMapEntry.KeyField.FieldID, "9W803", oTableMapEntry.OwnerField.FieldID, "9W804"))
            oSql.Where.AddSimplePart("9W805", oTableMapEntry.TableID)

            If sql.Length > 0 Then
               sql.AppendLine("UNION")
            End If
            sql.AppendLine(oSql.GetSQL)
         End Sub)

      For Each oDr As DataRow In DataBlock.DataEngine.GetDataTableFromQuery(sql.ToString, True, Nothing, -1).Rows
         Dim oInstalledPackage As New clInstalledPackage(oDr)
         ' Dictionary.Add needs each target identifier to come back only once from the combined
         ' query.
         mcolInstalledPackagesByTarget.Add(oInstalledPackage.Target, oInstalledPackage)
      Next
   End Sub

   ''' <summary>
   ''' Runs the change check for every package whose key matches "app_%" and returns the changed
   ''' packages keyed by app package key. Each call resets moProcessedPackages, so afterwards it
   ''' holds only the last app's results.
   ''' </summary>
   Public Function GetAllChangedPackages(Optional oProgress As clProgressCallback = Nothing) As Dictionary(Of String, List(Of clPackage))
      Dim dicChangedPackageList As New Dictionary(Of String, List(Of clPackage))

      Dim oSQL As New clSQLQueryNew(xtbl.XX.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("9W000", "app_%", mdPublicEnums.enClause_Operator.Clause_Like)

      For Each strAppPkgKey As String In DataBlock.DataEngine.GetRowDataList(oSQL.GetSQL(), Nothing, True, True).Select(Function(oTempRow) oTempRow.Key).ToList()
         Dim lChangedPackages As List(Of clPackage) = GetChangedPackagesListForApp(strAppPkgKey, oProgress)
         dicChangedPackageList.Add(strAppPkgKey, lChangedPackages)
      Next

      Return dicChangedPackageList
   End Function

   Public Function GetChangedPackagesListForApp(strPackageKey As String, Optional oProgress As clProgressCallback = Nothing) As List(Of clPackage)
      Dim oParentPackage As clPackage
      Dim strPkgKey As String

      'initialize result list
      moProcessedPackages = New clProcessedPackages

      ' The result object is reset before this check. The version stored in the package row is
      ' compared with the registry without installing anything, because bNotInstalled is False.
      If IsEmpty(strPackageKey) Then
         Trace(LogLevel.Warning, "clPackageManagementService.GetChangedPackagesListForApp", _T("Paket ID darf nicht leer sein"))

         Return Nothing
      Else
         strPkgKey = CheckAppPackageKey(strPackageKey)

         If Not oProgress Is Nothing Then
            oProgress.Message = _TF("Auflistung der geänderten installierten Pakete der '{0}'-App", strPkgKey)
         End If

         'Retrieve package data
         oParentPackage = GetPackageObject(strPkgKey)

         Return GetChangedPackagesList(oProgress, oParentPackage, False)
      End If
   End Function

   ''' <summary>
   ''' Returns the stored target row and the row described by the package's latest build-compatible
   ''' version as configuration XML. A package row that is not stored yet compares against an empty
   ''' row. It returns Nothing when the package has no "xml" file.
   ''' </summary>
   Public Function GetPackageLocalAndServerTargetConfigXML(strPackageKey As String) As clCompareResult
      Dim oPackageRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(strPackageKey, xtbl.XX.Table), False)

      'Identify if there is a record with the same target
      Dim oServerTargetRow As clRowData
      If oPackageRow.Status <> clRowData.enRowStatus.enPreparedForAdding Then
         oServerTargetRow = DataBlock.QueryRow(New clRowIdentifier(oPackageRow.FieldData("9W803").ValueString, oPackageRow.FieldData("9W804").ValueString, oPackageRow.FieldData("9W805").ValueString), False)
      Else
         oServerTargetRow = New clRowData
      End If

      Dim dicPackageFiles As Dictionary(Of String, String) = GetFilesFromPackageAsync(oPackageRow.Key, GetLatestPackageVersionForBuild(oPackageRow.Key).ToString).Result

      Dim strConfigXmlFileExtension As String = "xml"
      If Not dicPackageFiles.ContainsKey(strConfigXmlFileExtension) Then
         Return Nothing
      Else
         Dim oServerRow As clRowData = mdConfigurationManagement.GetRowsFromXML(MakeText(dicPackageFiles(strConfigXmlFileExtension)), False)(0)
         ' The server row gets the default owner of its table, as DoInstallUpdatePackage does, so
         ' the two XML texts match on owner.
         oServerRow.Owner = TableMap(oServerRow.TableID).DefaultOwner
         Return New clCompareResult With {.Local = oServerTargetRow.ToConfigXML(), .Server = oServerRow.ToConfigXML()}
      End If
   End Function

   ''' <summary>
   ''' Example: "crm" becomes "app_crm", while "app_crm" stays unchanged.
   ''' </summary>
   Private Function CheckAppPackageKey(strPackageKey As String) As String
      If Not strPackageKey.StartsWith("app_") Then
         strPackageKey = "app_" & strPackageKey
      End If

      Return strPackageKey
   End Function

   ''' <summary>
   ''' Turns registry versions with a pre-release dash into four-part versions. Example: "1.2.3-4"
   ''' becomes 1.2.3.4. FixPackageVersion reverses this.
   ''' </summary>
   Private Function GetVersionObject(strVersion As String) As Version
      If strVersion.Contains("-") Then
         strVersion = strVersion.Replace("-", ".")
      End If

      Return New Version(strVersion)
   End Function

   Private Sub DoOperations(oPackage As clPackage, Optional oProgress As clProgressCallback = Nothing, Optional bForceInstall As Boolean = False)
      'initialize result list
      moProcessedPackages = New clProcessedPackages

      InstallUpdatePackageWithDependencies(oProgress, oPackage, bForceInstall)

      ' Packages in Deleted are dependencies that the new version no longer needs. They are only
      ' logged here, not removed.
      If moProcessedPackages.Deleted.Count > 0 Then
         Trace(LogLevel.Debug, "clPackageManagementService.DoOperations", _T("Es wurden Abhängigkeiten gefunden die gelöscht werden können."))
      End If

      Trace(LogLevel.Debug, "clPackageManagementService.DoOperations", _TF("Für das '{0}'-Paket wurden:" & vbNewLine & "{1} - Pakete installiert" & vbNewLine & "{2} - Pakete aktualisiert" & vbNewLine & "{3} - Pakete unverändert" & vbNewLine & "{4} - Pakete gelöscht",
                                                                 oPackage.Key,
                                                                 moProcessedPackages.Installed.Count,
                                                                 moProcessedPackages.Updated.Count,
                                                                 moProcessedPackages.Unchanged.Count,
                                                                 moProcessedPackages.Deleted.Count))
   End Sub

   ''' <summary>
   ''' Gets the list of changed packages and stages each one into a single bulk, then saves and
   ''' applies the configuration once. If the list is Nothing (no registry version or cancelled),
   ''' nothing is saved.
   ''' </summary>
   Private Sub InstallUpdatePackageWithDependencies(oProgress As clProgressCallback, oPackage As clPackage, bForceInstall As Boolean)
      Dim oProgressSubTask As clProgressCallback = Nothing
      If Not oProgress Is Nothing Then
         oProgressSubTask = oProgress.SubProgress(1, "")
         oProgressSubTask.ProgressMax = 2
      End If
      Dim intStep As Integer = 1

      Dim lPackages As List(Of clPackage) = GetChangedPackagesList(oProgressSubTask, oPackage, bForceInstall)

      If Not lPackages Is Nothing Then
         'Datenbanken anpassen
         If Not oProgressSubTask Is Nothing Then
            oProgressSubTask.Increment(1, _TF("- Installationsschritte für die App: {0} von {1}", intStep, oProgressSubTask.ProgressMax))
         End If

         Dim oBulkSave As clRowObjectsBulk = New clRowObjectsBulk
         For Each Package As clPackage In lPackages
            ' Cancelling exits before SaveApplyConfig, so packages staged so far are discarded.
            If Not oProgressSubTask Is Nothing AndAlso oProgressSubTask.UserTerminated Then
               Exit Sub
            End If

            DoInstallUpdatePackage(oBulkSave, Package, Nothing, bForceInstall)
         Next

         intStep += 1
         If Not oProgressSubTask Is Nothing Then
            oProgressSubTask.Increment(1, _TF("- Installationsschritte für die App: {0} von {1}", intStep, oProgressSubTask.ProgressMax))
            oProgressSubTask.Done(True)
         End If
         oBulkSave.SaveApplyConfig(DataBlock)
      End If
   End Sub

   ''' <summary>
   ''' Walks the dependency tree of oPackage breadth-first, with colProcessedPkgs keeping each key
   ''' to a single visit. It returns the packages that need installing or updating. It records
   ''' unchanged packages in Unchanged and dependencies no longer needed in Deleted. It returns
   ''' Nothing if any package has no usable registry version, or on cancellation.
   ''' </summary>
   Private Function GetChangedPackagesList(oProgress As clProgressCallback, oPackage As clPackage, Optional bNotInstalled As Boolean = False) As List(Of clPackage)
      Dim lProcessedPackages As New List(Of clPackage)
      Dim strCurrentPkgKey As String
      Dim strParentPkgKey As String = oPackage.Key
      Dim colProcessedPkgs As New List(Of String)
      Dim oPackageLocalVersion As Version
      Dim oPackageLatestVersion As Version
      Dim colUpdatedPackageDependencies As List(Of String)
      Dim colNewPackageDependencies As List(Of String)
      Dim colDeletedPackageDependencies As List(Of String)

      colProcessedPkgs.Add(oPackage.Key)

      Dim queue As New Queue(Of String)
      queue.Enqueue(oPackage.Key)

      While queue.Count > 0
         strCurrentPkgKey = queue.Dequeue

         Try
            'Retrieve package properties
            If Not strCurrentPkgKey.Equals(strParentPkgKey) Then
               ' The root package keeps the object passed in, so settings made by the caller such
               ' as owner and version are kept. Dependencies are loaded from their rows.
               oPackage = GetPackageObject(strCurrentPkgKey)
            End If

            'Retrieve the version of the dependant package
            oPackageLocalVersion = GetVersionObject(If(IsNotEmpty(oPackage.PackageVersion), oPackage.PackageVersion, DEFAULT_VERSION))

            'Retrieve the latest version of the package based on the build license
            oPackageLatestVersion = GetLatestPackageVersionForBuild(oPackage.Key)

            ' The local version is the row's version, or 1.0.0 if the row has none. Reaching 1.0.0
            ' as the latest version means no release fits this build, which aborts the whole list.
            If oPackageLatestVersion.ToString.Equals(DEFAULT_VERSION) Then
               LogInfo("clPackageManagementService.GetChangedPackagesList", _TF("No available packages found in the registry for {0}.", oPackage.Key))
               Return Nothing
            Else
               ' From here on the package object carries the target version.
               ' DoInstallUpdatePackage downloads that version.
               oPackage.PackageVersion = oPackageLatestVersion.ToString

               colUpdatedPackageDependencies = New List(Of String)
               ' Old dependencies are read only for an installed package in a normal update.
               ' Passing the latest version as sub-version stores it in the cache, so the call two
               ' lines below needs no second registry query.
               If oPackageLocalVersion.CompareTo(GetVersionObject(DEFAULT_VERSION)) <> 0 AndAlso Not bNotInstalled Then
                  colUpdatedPackageDependencies = GetPackageDependencies(oPackage.Key, oPackageLocalVersion, oPackageLatestVersion)
               End If

               If oPackageLocalVersion.CompareTo(oPackageLatestVersion) = 0 AndAlso Not bNotInstalled Then
                  colNewPackageDependencies = New List(Of String)(colUpdatedPackageDependencies)
               Else
                  colNewPackageDependencies = GetPackageDependencies(oPackage.Key, oPackageLatestVersion)
               End If

               ' Example: local 2.0.0 needs {a, b} and latest 2.1.0 needs {b, c}. Removing {b, c}
               ' from the old list leaves {a}, which goes to Deleted, while b and c are queued
               ' unless already seen.
               For Each strPackage As String In colNewPackageDependencies
                  colUpdatedPackageDependencies.Remove(strPackage)
                  If Not colProcessedPkgs.Contains(strPackage) Then
                     colProcessedPkgs.Add(strPackage)
                     queue.Enqueue(strPackage)
                  End If
               Next

               colDeletedPackageDependencies = colUpdatedPackageDependencies
               If colDeletedPackageDependencies.Count > 0 Then
                  colDeletedPackageDependencies.ForEach(Sub(strDependencyPkgKey)
                                                           If Not moProcessedPackages.Deleted.Contains(strDependencyPkgKey) Then
                                                              moProcessedPackages.Deleted.Add(strDependencyPkgKey)
                                                           End If
                                                        End Sub)
               End If

               'Add the current changed package to the changed list
               If oPackageLocalVersion.CompareTo(oPackageLatestVersion) < 0 OrElse
                             oPackage.Target.IsEmpty() OrElse
                             IsEmpty(MakeText(DataBlock.GetDom(String.Format("{0}916", oPackage.TargetTable), enDOMFunction.DOMFirst, oPackage.Target, False))) Then

                  ' A package is listed as changed when it is older than the latest version, has
                  ' no target yet, or its target's field 916 in the target table reads empty.
                  lProcessedPackages.Add(oPackage)
               Else
                  AddToList(moProcessedPackages.Unchanged, oPackage.Key)
               End If
               If Not oProgress Is Nothing AndAlso oProgress.UserTerminated Then
                  Return Nothing
               End If
            End If
         Catch ex As Exception
            ' Any failure is rethrown with the key of the package being processed, and the
            ' original exception is kept as the inner exception.
            Throw New MimevelException(_TF("Bei der Prüfung auf geänderte Pakete ist ein Fehler bei Paket {0} aufgetreten.", strCurrentPkgKey), ex)
         End Try
      End While

      Return lProcessedPackages
   End Function

   ''' <summary>
   ''' A package whose row does not exist yet still yields an object. Callers detect this through
   ''' the row status not being enReady.
   ''' </summary>
   Private Function GetPackageObject(strPkgKey As String) As clPackage
      Return New clPackage(DataBlock, DataBlock.QueryRow(New clRowIdentifier(strPkgKey, xtbl.XX.Table), False))
   End Function

   ''' <summary>
   ''' Returns the dependency names of a package version, read from registry metadata on a cache
   ''' miss. When oSubVersion differs from oVersion, its list is cached from the same metadata
   ''' response. A version without dependencies is cached as an empty list. A copy is returned
   ''' because callers remove entries from it.
   ''' </summary>
   Private Function GetPackageDependencies(strPkgKey As String, oVersion As Version, Optional oSubVersion As Version = Nothing) As List(Of String)
      mcolPkgVersionDependencies.TryAdd(strPkgKey, New Concurrent.ConcurrentDictionary(Of Version, List(Of String)))
      If Not mcolPkgVersionDependencies(strPkgKey).ContainsKey(oVersion) Then
         Dim colDependencies As Dictionary(Of String, NPMVersionSchema) = moClient.GetGeneralPackageMetaData(strPkgKey).versions
         ' Metadata is keyed by registry version strings, so the four-part version is turned back
         ' into the dash form first.
         Dim lDependencies As List(Of String) = colDependencies(FixPackageVersion(oVersion.ToString)).dependencies?.Keys.ToList

         mcolPkgVersionDependencies(strPkgKey).TryAdd(oVersion, If(lDependencies, New List(Of String)))

         If Not oSubVersion Is Nothing AndAlso oVersion.CompareTo(oSubVersion) <> 0 Then
            lDependencies = colDependencies(FixPackageVersion(oSubVersion.ToString)).dependencies?.Keys.ToList
            mcolPkgVersionDependencies(strPkgKey).TryAdd(oSubVersion, If(lDependencies, New List(Of String)))
         End If
      End If

      Return New List(Of String)(mcolPkgVersionDependencies(strPkgKey)(oVersion))
   End Function

   ''' <summary>
   ''' Finds the package key (9W000) whose target key (9W803) equals the given key. It returns
   ''' Nothing when there is none, otherwise the latest build-compatible version of that package.
   ''' </summary>
   Public Function GetLatestPackageVersionForBuildByTarget(strPkgKey As String) As Version
      Dim strDepPkgName As String = MakeText(DataBlock.GetDom("9W000", enDOMFunction.DOMAll, clDataEngine.WhereCollectionFactory(New String()() {New String() {"9W803", strPkgKey}}), Nothing))
      If IsEmpty(strDepPkgName) Then
         Return Nothing
      Else
         Return GetLatestPackageVersionForBuild(strDepPkgName)
      End If
   End Function

   ''' <summary>
   ''' Picks the newest package version that fits the running software version. It first takes the
   ''' stable tag for the software's minor number. If that tag points above the software version, it
   ''' scans all registry versions instead. Example: software 7.12.5 with tag 7.12.8 falls back to
   ''' the highest version up to 7.12.5, or to 1.0.0 if no version qualifies.
   ''' </summary>
   Private Function GetLatestPackageVersionForBuild(strPkgKey As String) As Version
      Dim oCurrentVersion As Version = GetVersionObject(SoftwareCoreVersion)
      Dim oLatestAvailableVersion As Version = GetLatestPackageVersion(strPkgKey, oCurrentVersion.Minor.ToString)

      If oCurrentVersion.Minor < oLatestAvailableVersion.Minor OrElse
         (oCurrentVersion.Minor = oLatestAvailableVersion.Minor AndAlso oCurrentVersion.Build < oLatestAvailableVersion.Build) Then
         oLatestAvailableVersion = GetVersionObject(DEFAULT_VERSION)
         For Each strVersion In moClient.GetGeneralPackageMetaData(strPkgKey).versions.Keys
            Dim oTempVersion As Version = GetVersionObject(strVersion)
            ' Keeps the highest version that is at most the software version. A version equal to
            ' the current best also replaces it.
            If oLatestAvailableVersion.CompareTo(oTempVersion) <= 0 AndAlso oTempVersion.CompareTo(oCurrentVersion) <= 0 Then
               oLatestAvailableVersion = oTempVersion
            End If
         Next
      End If
      Return oLatestAvailableVersion
   End Function

   ''' <summary>
   ''' Reads the dist-tag "Stable_X_" plus the minor number. Example: minor 12 reads tag
   ''' "Stable_X_12". Without that tag, it returns the highest version in the metadata, starting
   ''' from 1.0.0. Missing dist-tags mean the package is not in the registry, which throws
   ''' VersionNotFoundException.
   ''' </summary>
   Private Function GetLatestPackageVersion(strPackageName As String, strStableVersion As String) As Version
      'Read it from the dist-tags
      Dim colVersions As Dictionary(Of String, String)
      Dim strStableTagKey As String = $"Stable_X_{strStableVersion}"
      colVersions = moClient.GetPackageDistTags(strPackageName)

      Dim strStableUniqueTag As String
      Dim oGeneralPackageMetaResponse As mimevel.apiclient.gitlab.package.npm.[get].Response

      If Not colVersions Is Nothing Then
         strStableUniqueTag = Nothing
         If colVersions.TryGetValue(strStableTagKey, strStableUniqueTag) Then
            Return GetVersionObject(strStableUniqueTag)
         Else
            oGeneralPackageMetaResponse = moClient.GetGeneralPackageMetaData(strPackageName)

            Dim oLatestAvailableVersion As Version = GetVersionObject(DEFAULT_VERSION)

            For Each oKvp As KeyValuePair(Of String, NPMVersionSchema) In oGeneralPackageMetaResponse.versions
               Dim oTempVersion As Version = GetVersionObject(oKvp.Key)
               If oTempVersion.CompareTo(oLatestAvailableVersion) > 0 Then
                  oLatestAvailableVersion = oTempVersion
               End If
            Next

            Return oLatestAvailableVersion
         End If
      Else
         Throw New VersionNotFoundException($"In der Registry sind keine Pakete mit dem Namen '{strPackageName}' vorhanden.")
      End If
   End Function

   ''' <summary>
   ''' Loads the package by key, sets the given version, and installs it without force.
   ''' </summary>
   Private Sub DoInstallUpdatePackage(oBulkSave As clRowObjectsBulk, strPackageKey As String, strVersion As String, Optional colPackageFiles As Dictionary(Of String, String) = Nothing)
      Dim oPackage As clPackage = GetPackageObject(strPackageKey)
      oPackage.PackageVersion = strVersion
      DoInstallUpdatePackage(oBulkSave, oPackage, colPackageFiles, False)
   End Sub

   ''' <summary>
   ''' Downloads the package files unless they are passed in and turns the package's XML into its
   ''' target row. Both rows are staged into the bulk without saving. A package with no files stages
   ''' nothing, not even its own row.
   ''' </summary>
   Private Sub DoInstallUpdatePackage(oBulkSave As clRowObjectsBulk, oPackage As clPackage, colPackageFiles As Dictionary(Of String, String), Optional bForceInstall As Boolean = False)
      Try
         If colPackageFiles Is Nothing Then
            colPackageFiles = GetFilesFromPackageAsync(oPackage.Key, oPackage.PackageVersion).Result
         End If
         If colPackageFiles.Count = 0 Then
            Return
         End If

         Dim strConfigXmlFileExtension As String = "xml"
         If colPackageFiles.ContainsKey(strConfigXmlFileExtension) Then
            ' Only the first row described by the XML is used as the target. Its original ID is
            ' kept so the references mapping can be built later.
            Dim oApp1Row As clRowData = mdConfigurationManagement.GetRowsFromXML(MakeText(colPackageFiles(strConfigXmlFileExtension)), False)(0)
            Dim strOriginalRowID As String = oApp1Row.Identifier.WebFullID
            oApp1Row.Owner = TableMap(oApp1Row.TableID).DefaultOwner()
            oApp1Row.SetFieldData(oApp1Row.Table.VersionField, oPackage.PackageVersion)

            'If the target is not specified, it picks it up from the record configuration.
            If IsEmpty(oPackage.TargetID) OrElse IsEmpty(oPackage.TargetOwner) OrElse IsEmpty(oPackage.TargetTable) Then
               ' A package without a complete target takes over the identifier of the XML row.
               oPackage.Target = oApp1Row.Identifier
            End If

            ' The key field type of the target table decides how the target key is chosen.
            Dim eFieldType As mdFieldmap.enFieldType = TableMap(oPackage.TargetTable).KeyField.FieldType

            'Check if the target field is stateful or stateless
            If eFieldType = mdFieldmap.enFieldType.enAutoCounterXP Then
               ' An installed package reuses its stored target key, so the existing row is updated
               ' instead of duplicated.
               If oPackage.Row.Status = clRowData.enRowStatus.enReady Then
                  oApp1Row.Identifier = oPackage.Target
                  CheckPackageTargetRow(oPackage.Key, oApp1Row, bForceInstall)
               Else
                  'If the row status is new, the reference is different for every instance so it will be changed with the new ID before drop
                  oApp1Row.SetAutoCounterKey(xtbl.RE.Table, DataBlock)
                  ' A new target receives a fresh auto-counter key. The package row stores that
                  ' key as TargetID, and the package counts as installed.
                  oApp1Row.Status = clRowData.enRowStatus.enPreparedForAdding

                  oPackage.TargetID = oApp1Row.Key
                  If Not moProcessedPackages.Installed.Contains(oPackage.Key) Then
                     moProcessedPackages.Installed.Add(oPackage.Key)
                  End If
               End If
               ' Records the mapping from the XML's original row ID to the actual row ID in the
               ' form "original=actual;".
               oPackage.References = $"{strOriginalRowID}={oApp1Row.WebFullID};"
            Else
               CheckPackageTargetRow(oPackage.Key, oApp1Row, bForceInstall)
            End If

            oApp1Row.SaveBulk(oBulkSave)
         End If

         oPackage.SaveBulk(oBulkSave)
      Catch ex As Exception
         Throw New MimevelException(_TF("Bei der Installation bzw. Update des Pakets '{0}' ist ein Fehler aufgetreten.", oPackage.Key), ex)
      End Try
   End Sub

   ''' <summary>
   ''' Decides whether the target row is added or updated. A row that exists without a package entry
   ''' throws. A row whose installed version is empty is only updated when forced, and otherwise
   ''' throws. Either way the cache then holds this package as the owner of the target.
   ''' </summary>
   Private Sub CheckPackageTargetRow(strPkgKey As String, oTargetRow As clRowData, bForceInstall As Boolean)
      Dim oCurrentPackage As clInstalledPackage = Nothing
      If Not mcolInstalledPackagesByTarget.TryGetValue(oTargetRow.Identifier, oCurrentPackage) Then
         If DataBlock.GetDataEngine.CheckIDExists(oTargetRow) Then
            Throw New MimevelException(_TF("Der Datensatz {0} existiert ohne Package Referenz, dies ist ein Fehlerzustand und muss behoben werden.", oTargetRow.WebFullID))
         Else
            oTargetRow.Status = clRowData.enRowStatus.enPreparedForAdding
            AddToList(moProcessedPackages.Installed, strPkgKey)
         End If
      Else
         If IsNotEmpty(oCurrentPackage?.TargetVersion) OrElse bForceInstall Then
            AddToList(moProcessedPackages.Updated, strPkgKey)
         Else
            Throw New MimevelException(_TF("Der Datensatz {0} ist angepasst. Dieser kann nur aktualisiert werden, wenn er dem Standard entspricht.", oTargetRow.WebFullID))
         End If
      End If

      mcolInstalledPackagesByTarget.AddOrSet(oTargetRow.Identifier, New clInstalledPackage(strPkgKey, oTargetRow))
   End Sub

   ''' <summary>
   ''' One installed package and its target row. It is built either from a row of the
   ''' GetInstalledPackages query or from a target row being installed, so both sources give the
   ''' same cache entry.
   ''' </summary>
   Private Class clInstalledPackage
      Public Property PackageName As String
      Public Property TargetID As String
      Public Property TargetOwner As String
      Public Property TargetTable As String
      Public Property TargetVersion As String

      Public ReadOnly Property Target As clRowIdentifier
         Get
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
         End Get
      End Property

      Public Sub New(oRow As DataRow)
         ' Columns are looked up by the real database names of the package table fields. The
         ' version uses the "Version" alias from the query.
         PackageName = MakeText(oRow(FieldMap("9W000").RealFieldName))
         TargetID = MakeText(oRow(FieldMap("9W803").RealFieldName))
         TargetOwner = MakeText(oRow(FieldMap("9W804").RealFieldName))
         TargetTable = MakeText(oRow(FieldMap("9W805").RealFieldName))
         TargetVersion = MakeText(oRow("Version"))
      End Sub

      Public Sub New(strPkgName As String, oTargetRow As clRowData)
         PackageName = strPkgName
         TargetID = oTargetRow.Key
         TargetOwner = oTargetRow.Owner
         TargetTable = oTargetRow.TableID
         TargetVersion = oTargetRow.FieldData(oTargetRow.Table.VersionField.FieldID).ValueString
      End Sub
   End Class

   Private Function FixPackageVersion(strVersion As String) As String
      Dim oVersion As New Version(strVersion)

      If oVersion.Revision > -1 Then
         Return $"{oVersion.Major}.{oVersion.Minor}.{oVersion.Build}-{oVersion.Revision}"
      Else
         Return oVersion.ToString
      End If
   End Function

   ''' <summary>
   ''' Adds a key only if the list does not contain it yet.
   ''' </summary>
   Private Sub AddToList(colPackageNames As List(Of String), strPkgKey As String)
      If Not colPackageNames.Contains(strPkgKey) Then
         colPackageNames.Add(strPkgKey)
      End If
   End Sub

   ''' <summary>
   ''' Downloads the package tarball, gunzips it and reads each tar file entry as UTF-8 text. It
   ''' returns the texts keyed by file extension, so a package supplies at most one file per
   ''' extension. Callers block on Result.
   ''' </summary>
   Private Async Function GetFilesFromPackageAsync(strPackageKey As String, strVersion As String) As Task(Of Dictionary(Of String, String))
      'Read it directly from the server the tarStream will be full of type TarEntry which has the files inside
      Dim cts As CancellationToken = CancellationToken.None
      ' Keys are the text after the last dot of the entry name. Example: "package/config.xml"
      ' gives "xml", and a name without a dot gives the whole name.
      Dim colPackageFiles As New Dictionary(Of String, String)

      Try
         Dim rawPackage As Byte() = moClient.GetPackageArchive(strPackageKey, FixPackageVersion(strVersion))
         Using mem As New MemoryStream(rawPackage)
            Using gzip As New GZipStream(mem, CompressionMode.Decompress)
               Using tarStream As New TarInputStream(gzip, System.Text.Encoding.UTF8)

                  Dim entry As TarEntry
                  While True
                     entry = Await tarStream.GetNextEntryAsync(cts)

                     If Not entry Is Nothing Then
                        'File at this point has the content of one of the entries
                        If Not entry.IsDirectory Then
                           ' The whole entry is read into a buffer sized from the tar header, so
                           ' entries must fit into an Integer length.
                           Dim buffer As Byte() = New Byte(CInt(entry.Size) - 1) {}
                           tarStream.ReadExactly(buffer)
                           Dim content As String = System.Text.Encoding.UTF8.GetString(buffer)
                           ' Removes a leading Unicode byte-order mark so the XML text parses from
                           ' its first character.
                           If content.Length > 0 AndAlso content(0) = ChrW(65279) Then
                              content = content.Substring(1)
                           End If

                           Dim strExtension As String = entry.Name.Substring(entry.Name.LastIndexOf("."c) + 1)
                           ' Markdown files are skipped, so a README does not take up an extension
                           ' key.
                           If strExtension.Equals("md") Then
                              Continue While
                           End If

                           ' A second file with the same extension makes Add throw, which is
                           ' wrapped in the exception below.
                           colPackageFiles.Add(strExtension, content)
                        End If
                     Else
                        Return colPackageFiles
                     End If
                  End While
               End Using
            End Using
         End Using
      Catch ex As Exception
         ' Download, decompression and read failures are rethrown with the package key and
         ' version.
         Throw New MimevelException(_TF("Beim Auflisten der Dateien des '{0}@{1}'-Pakets aus dem TGZ-Archiv ist ein Fehler aufgetreten.", strPackageKey, strVersion), ex)
      End Try
   End Function
End Class
