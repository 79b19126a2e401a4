' Carries out one-off migrations of customer configuration files, which exist both as element
' records in the database and as files in a GitLab repository with one branch per record, and runs
' a validation pass over the configuration. Each migration selects element records by a path
' pattern, sorted by branch. It rewrites each record's path or file content, queues the changed
' rows in one bulk object and collects, per branch, the new files and the new-to-old path pairs.
' After the loop it pushes one commit per branch, stores the new branch head through SetGitHead
' and saves the bulk rows, then calls UpdateConfigElementRecords to refresh derived fields.
' CheckSystemConfiguration runs a fixed sequence of checks that add error records to a shared
' clConfigCheck and folds their results into one Boolean.
Imports eAgentur.Fields.SQL
Imports eAgentur.mdProcessManagement
Imports eAgentur.PublicEnums
Imports eAgentur.SQL
Imports Microsoft.Data.SqlClient
Imports Renci.SshNet
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports mimevel.apiclient.gitlab.commit.post

Partial Public Module mdConfigurationManagement

#Region "Modification of the customer Configuration"

    ''' <summary>
    ''' Modifies the structure of the translationkeys. The create documents labels has to be in the same structure
    ''' as the create documents documents with config|cms|documents|<insert period code=""> -&gt; cmskey|documents|....
    ''' Merging the translation entries in the Database only is done with this structure, so that this is done as a customer
    ''' modification
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    Friend Sub ChangeProductConfigurationDocumentTranslationkey(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        ' Field 9V800 holds the repository path of each element record and 9V802 its branch, as
        ' the loop below reads them; only records with a non-empty path are selected.
        Dim sqlConfig As New clSQLQueryNew(xtbl.CE.Table)
        sqlConfig.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9V800"))

        ' In a SQL LIKE pattern an unescaped underscore matches any single character, so [_] is
        ' used to match a literal underscore in the file name, while % matches the language folder
        ' and the document part.
        sqlConfig.Where.AddSimplePart("9V800", $"ixberen/language/%/cms[_]config[_]documents[_]%.xml", enClause_Operator.Clause_Like)

        ' Sorting by branch keeps the records of one branch together, so they are processed in
        ' branch order.
        sqlConfig.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9V802"))

        ' Supplies the configuration API URL and key that every GitLab client in this method is
        ' built with.
        Dim licenseData As LicenseDataClient = GetLicenseData()

        ' Per branch, newRepoFiles maps each new repository path to the old path it replaces, and
        ' treeFiles maps the same new path to the rewritten file bytes; both are handed to
        ' PushRepository together.
        Dim newRepoFiles As New Dictionary(Of String, Dictionary(Of String, String))
        Dim treeFiles As New Dictionary(Of String, Dictionary(Of String, Byte()))

        Dim bulkelement As New clRowObjectsBulk

        Dim elementData As List(Of clRowData) = sqlConfig.GetRowDataList(oDataBlock)

        ' Allows one step per row plus three, e.g. 10 translation records give a maximum of 13.
        If oProgress IsNot Nothing Then oProgress.ProgressMax = elementData.Count + 3


        Dim intCount = 1
        ' Without a configuration API URL, the read, rewrite, push and bulk save are all skipped,
        ' but the element records are still refreshed by the final UpdateConfigElementRecords
        ' call.
        If IsNotEmpty(GetLicenseData.ConfigurationApiUrl) Then
            For Each elementRow In elementData
                Dim oldTranslationPath = elementRow.FieldData("9V800").ValueString

                If oProgress IsNot Nothing Then oProgress.Increment(1, _TF("Umbenennung der Übersetzung {0} ({1}/{2})", oldTranslationPath, intCount, elementData.Count))

                Dim branch = elementRow.FieldData("9V802").ValueString

                ' Skip master branch on development environment
                If branch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then Continue For

                ' Both dictionaries receive their branch entry together, so the push loop can
                ' index treeFiles with every branch key taken from newRepoFiles.
                If Not newRepoFiles.ContainsKey(branch) Then
                    newRepoFiles.Add(branch, New Dictionary(Of String, String))
                    treeFiles.Add(branch, New Dictionary(Of String, Byte()))
                End If

                ' A client is built for the branch of the current row; the repository owner is
                ' ConfigurationRepositoryOwner, or Settings.UID when that setting is empty.
                Dim gitApi As New clGitlabApi(licenseData.ConfigurationApiUrl, licenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), branch, "customer")

                ' Reads the current file bytes from this row's branch; they are decoded as UTF-8
                ' and parsed into a row so that single fields can be rewritten.
                Dim translationFile = gitApi.GetFileByFilePath(oldTranslationPath)

                Dim translationRowData As New clRowData
                translationRowData.FromValidXML(Text.Encoding.UTF8.GetString(translationFile))

                ' Rewrites the translation key prefix in field 46000, e.g.
                ' "cms|config|documents|invoice" becomes "cmskey|invoice"; String.Replace changes
                ' every occurrence in the value.
                translationRowData.SetFieldData("46000", translationRowData.FieldData("46000").ValueString _
                                                                .Replace("cms|config|documents|", "cmskey|"))

                ' The regenerated XML has CRLF line breaks turned into LF before it is encoded
                ' back to UTF-8 bytes for the commit.
                translationFile = Text.Encoding.UTF8.GetBytes(translationRowData.ToConfigXML.Replace(vbCrLf, vbLf))

                ' Renames the file to match the new key, e.g.
                ' ".../cms_config_documents_invoice.xml" becomes ".../cmskey_invoice.xml".
                Dim newTranslationPath = elementRow.FieldData("9V800").ValueString _
                                                                   .Replace("/cms_config_documents_", "/cmskey_")

                ' The record keeps pointing at its file by taking over the new path; the change is
                ' only queued here and reaches the database with the bulk save after the pushes.
                elementRow.SetFieldData("9V800", newTranslationPath)

                ' Rows are queued even when the path did not change.
                elementRow.SaveBulk(bulkelement)

                ' Only files, which differ
                If Not oldTranslationPath.Equals(newTranslationPath) Then
                    ' Dictionary.Add throws if the same new path occurs twice within one branch.
                    newRepoFiles(branch).Add(newTranslationPath, oldTranslationPath)
                    treeFiles(branch).Add(newTranslationPath, translationFile)
                End If

                ' User abort
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub

                ' The counter only feeds the progress text.
                intCount += 1
            Next

            ' An abort here returns before any push or bulk save, so neither the repository nor
            ' the database has been changed.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub

            ' Push the new File into the repository and delete the old file
            For Each branchentry In newRepoFiles
                ' One client per collected branch, so each branch receives a single commit with
                ' all its renamed files.
                Dim gitApi As New clGitlabApi(licenseData.ConfigurationApiUrl, licenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), branchentry.Key, "customer")
                ' Branches whose rows all kept their path have empty maps and get no commit.
                If treeFiles(branchentry.Key).Count > 0 AndAlso branchentry.Value.Count > 0 Then
                    gitApi.PushRepository("updating wrong translation key from 'cms|config|documents' to 'cmskey'", treeFiles(branchentry.Key), branchentry.Value)

                    ' After the commit, the branch head is read back and its id is stored for the
                    ' branch through SetGitHead.
                    SetGitHead(gitApi.Branch, CType(gitApi.GetRepositoryHead(), Response).id)
                End If
            Next

            ' The queued rows are written only after every branch has been pushed, so the database
            ' paths change after the repository.
            bulkelement.Save(oDataBlock)
        End If

        ' Update WebFullID, NaviTitle and NaviKey, and the Entityfield for all translation element records
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.eni18nConfig)

    End Sub

    ''' <summary>
    ''' Moves all Production related accounting data to the accounting mandanten path
    ''' </summary>
    Friend Sub MoveProductAccountingDataToAccountingPath(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)

        ' Entity keys whose product configuration files are moved; keys missing from
        ' mdGlobals.TableMap are skipped.
        Dim lstEntities As String() = New String() {"61", "6C", "67", "66", "2C", "G2"}

        For Each entity In lstEntities

            If oProgress IsNot Nothing Then oProgress.ProgressMax += 6

            If Not mdGlobals.TableMap.ContainsKey(entity) Then Continue For

            Dim tablemapEntry = mdGlobals.TableMap(entity)

            Dim sqlConfig As New clSQLQueryNew(xtbl.CE.Table)

            sqlConfig.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9V800"))

            ' Matches any file below ProductConfigurationBasePath whose name is the entity name
            ' from the table map followed by ".xml".
            sqlConfig.Where.AddSimplePart("9V800", $"{ProductConfigurationBasePath}%/{tablemapEntry.Entity}.xml", enClause_Operator.Clause_Like)

            sqlConfig.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9V802"))

            Dim licenseData As LicenseDataClient = GetLicenseData()

            ' With no configuration API URL, this entity is skipped entirely and nothing is queued
            ' or pushed for it.
            If Not IsNotEmpty(licenseData.ConfigurationApiUrl) Then Continue For

            ' The maps and bulk object are created per entity, so each entity gets its own commit
            ' per branch and its own bulk save.
            Dim newRepoFiles As New Dictionary(Of String, Dictionary(Of String, String))
            Dim treeFiles As New Dictionary(Of String, Dictionary(Of String, Byte()))

            Dim bulkelement As New clRowObjectsBulk

            Dim elementData As List(Of clRowData) = sqlConfig.GetRowDataList(oDataBlock)


            ' Sets the maximum for this entity's pass to its row count plus three.
            If oProgress IsNot Nothing Then oProgress.ProgressMax = elementData.Count + 3

            Dim intCount = 1

            For Each elementRow In elementData
                Dim oldPath = elementRow.FieldData("9V800").ValueString

                If oProgress IsNot Nothing Then oProgress.Increment(1, _TF("Umbenennung des Elements {0} ({1}/{2})", oldPath, intCount, elementData.Count))

                Dim branch = elementRow.FieldData("9V802").ValueString

                ' Skip master branch on development environment
                If branch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then Continue For

                If Not newRepoFiles.ContainsKey(branch) Then
                    newRepoFiles.Add(branch, New Dictionary(Of String, String))
                    treeFiles.Add(branch, New Dictionary(Of String, Byte()))
                End If

                ' Swaps the base path, e.g. "<ProductConfigurationBasePath>x/Foo.xml" becomes
                ' "<AccountingConfigurationBasePath>x/Foo.xml"; String.Replace changes every
                ' occurrence in the path.
                Dim newPath = oldPath.Replace(ProductConfigurationBasePath, AccountingConfigurationBasePath)

                elementRow.SetFieldData("9V800", newPath)

                elementRow.SaveBulk(bulkelement)
                ' Only files, which differ
                If Not oldPath.Equals(newPath) Then
                    newRepoFiles(branch).Add(newPath, oldPath)
                    ' Nothing is passed as content: this method neither reads nor rewrites the
                    ' file body, and only the new-to-old path pair describes the move.
                    treeFiles(branch).Add(newPath, Nothing)
                End If

                ' User abort
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub

                intCount += 1
            Next

            ' An abort returns from the whole method, skipping the remaining entities and both
            ' UpdateConfigElementRecords calls.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub

            ' Push the new File into the repository and delete the old file
            For Each branchentry In newRepoFiles
                Dim gitApi As New clGitlabApi(licenseData.ConfigurationApiUrl, licenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), branchentry.Key, "customer")
                If treeFiles(branchentry.Key).Count > 0 AndAlso branchentry.Value.Count > 0 Then
                    gitApi.PushRepository("moving accounting data from product to accounting mandator", treeFiles(branchentry.Key), branchentry.Value)

                    SetGitHead(gitApi.Branch, CType(gitApi.GetRepositoryHead(), Response).id)
                End If
            Next

            ' Saved per entity after that entity's pushes, so entities already finished stay saved
            ' if a later one fails.
            bulkelement.Save(oDataBlock)
        Next

        ' Update WebID, Entity, Datatype for Productconfig files
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.enProductConfig)
        ' Update WebID, Entity, Datatype for Accounting files
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.enAccountingConfig)
    End Sub

    ''' <summary>
    ''' Migrates the common table selection from batchjobparams to pure tablelist if exists
    ''' </summary>
    Friend Sub RenameCommonTablesToTabellenInBatchJobParameters(oDataBlock As clDataBlock, Optional oProgress As clProgressCallback = Nothing)
        Dim sqlConfig As New clSQLQueryNew(xtbl.CE.Table)
        sqlConfig.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9V800"))

        ' Selects every batch job parameter file; unlike the other migrations, the path is not
        ' changed, only the content.
        sqlConfig.Where.AddSimplePart("9V800", $"ixberen/config/batchjob/%.xml", enClause_Operator.Clause_Like)

        sqlConfig.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9V802"))

        Dim licenseData As LicenseDataClient = GetLicenseData()

        Dim newRepoFiles As New Dictionary(Of String, Dictionary(Of String, String))
        Dim treeFiles As New Dictionary(Of String, Dictionary(Of String, Byte()))

        Dim bulkelement As New clRowObjectsBulk

        Dim elementData As List(Of clRowData) = sqlConfig.GetRowDataList(oDataBlock)

        If oProgress IsNot Nothing Then oProgress.ProgressMax = elementData.Count + 3


        Dim intCount = 1
        If IsNotEmpty(GetLicenseData.ConfigurationApiUrl) Then
            For Each elementRow In elementData
                Dim batchjobPath = elementRow.FieldData("9V800").ValueString

                If oProgress IsNot Nothing Then oProgress.Increment(1, _TF("Umbenennung in BatchjobParam xml {0} ({1}/{2})", batchjobPath, intCount, elementData.Count))

                Dim branch = elementRow.FieldData("9V802").ValueString

                ' Skip master branch on development environment
                If branch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then Continue For

                ' Only treeFiles receives files in this method; the newRepoFiles entry stays empty
                ' and serves to list the branches for the push loop.
                If Not newRepoFiles.ContainsKey(branch) Then
                    newRepoFiles.Add(branch, New Dictionary(Of String, String))
                    treeFiles.Add(branch, New Dictionary(Of String, Byte()))
                End If

                Dim gitApi As New clGitlabApi(licenseData.ConfigurationApiUrl, licenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), branch, "customer")

                Dim batchjobParamFile = gitApi.GetFileByFilePath(batchjobPath)

                Dim batchjobParamData As New clRowData
                batchjobParamData.FromValidXML(Text.Encoding.UTF8.GetString(batchjobParamFile))

                ' Files without a value in field 9D808 are left as they are and are not pushed.
                If batchjobParamData.ContainsField("9D808") AndAlso Not batchjobParamData.FieldData("9D808").Empty Then
                    ' Field 9D808 holds the job parameters as property-bag XML.
                    Dim batchjobParam As New clXMLPropBag(batchjobParamData.FieldData("9D808").ValueString)

                    ' The section name is the description of the enUpdatePublicTables batch job
                    ' type.
                    Dim strSectionname = GetEnumDescription(GetType(clBatchJob.enDefaultBatchJobType), clBatchJob.enDefaultBatchJobType.enUpdatePublicTables)

                    ' The CommonTables value is copied to Tabellen before CommonTables is deleted;
                    ' reversing these two lines would lose the value.
                    batchjobParam.SetXMLValue(strSectionname, "Tabellen", batchjobParam.GetXMLValue(strSectionname, "CommonTables"))
                    batchjobParam.deleteXMLValue(strSectionname, "CommonTables")

                    batchjobParamData.SetFieldData("9D808", batchjobParam.XML)

                    batchjobParamFile = Text.Encoding.UTF8.GetBytes(batchjobParamData.ToConfigXML)

                    ' Stored under the unchanged path, so the push replaces the file in place.
                    treeFiles(branch).Add(batchjobPath, batchjobParamFile)

                End If
                ' User abort
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub

                intCount += 1
            Next

            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub

            ' Push the updated batchjobparam xml file into the repository
            For Each branchentry In newRepoFiles
                Dim gitApi As New clGitlabApi(licenseData.ConfigurationApiUrl, licenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), branchentry.Key, "customer")
                ' Only the file map is checked, because the rename map of each branch is empty
                ' here.
                If treeFiles(branchentry.Key).Count > 0 Then
                    gitApi.PushRepository("updating tablenames for common data download in batchjobxml field", treeFiles(branchentry.Key), branchentry.Value)

                    SetGitHead(gitApi.Branch, CType(gitApi.GetRepositoryHead(), Response).id)
                End If
            Next

            bulkelement.Save(oDataBlock)
        End If

        ' Update WebFullID, NaviTitle and NaviKey, and the Entityfield for all system element records
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.enSystemConfig)

    End Sub

#End Region

#Region "Check Configuration completness"

    ''' <summary>
    ''' Deletes every element record with the path strPath from the database and from the repository
    ''' of each record's branch, with one delete commit per branch that carries strMessage, then
    ''' refreshes the settings element records.
    ''' </summary>
    Private Sub RemoveElement(oDataBlock As clDataBlock, strPath As String, strMessage As String, Optional oProgress As clProgressCallback = Nothing)

        Dim sqlConfig As New clSQLQueryNew(xtbl.CE.Table)
        sqlConfig.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9V800"))
        ' Filters the path field with strPath as given.
        sqlConfig.Where.AddSimplePart("9V800", strPath)

        sqlConfig.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("9V802"))

        Dim licenseData As LicenseDataClient = GetLicenseData()

        Dim treeFiles As New Dictionary(Of String, Dictionary(Of String, Byte()))

        Dim bulkelement As New clRowObjectsBulk

        Dim elementData As List(Of clRowData) = sqlConfig.GetRowDataList(oDataBlock)

        If oProgress IsNot Nothing Then oProgress.ProgressMax = elementData.Count + 3

        Dim intCount = 1

        If IsNotEmpty(GetLicenseData.ConfigurationApiUrl) Then
            ' Per branch, the list of repository paths to delete.
            Dim newRepoFiles As New Dictionary(Of String, List(Of String))

            For Each elementRow In elementData
                Dim elementPath = elementRow.FieldData("9V800").ValueString
                Dim branch = elementRow.FieldData("9V802").ValueString

                ' Skip master branch on development environment
                If branch.Equals("master") AndAlso Settings.DBProps.Environment = enEnvironmentType.DEV Then Continue For

                If Not newRepoFiles.ContainsKey(branch) Then
                    newRepoFiles.Add(branch, New List(Of String))
                End If

                newRepoFiles(branch).Add(elementPath)

                ' The row deletion is only queued; it reaches the database in the bulk save after
                ' the repository deletes.
                elementRow.DeleteBulk(bulkelement)

                intCount += 1
            Next


            ' Delete the files from the repository
            For Each branchentry In newRepoFiles
                Dim gitApi As New clGitlabApi(licenseData.ConfigurationApiUrl, licenseData.ConfigurationApiKey, If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value), branchentry.Key, "customer")
                ' Guards against branches with no collected paths.
                If newRepoFiles(branchentry.Key).Count > 0 Then
                    gitApi.PushRepositoryDelete(strMessage, branchentry.Value)

                    SetGitHead(gitApi.Branch, CType(gitApi.GetRepositoryHead(), Response).id)
                End If
            Next

        End If
        ' Runs outside the URL check; without a configuration API URL no rows were queued, so
        ' nothing is deleted.
        bulkelement.Save(oDataBlock)
        ' Update WebFullID, NaviTitle and NaviKey, and the Entityfield for all settings element records
        UpdateConfigElementRecords(oDataBlock, If(oProgress, New clProgressCallback(1)), enConfigType.enSettingsConfig)
    End Sub

#End Region

#Region "Check of the Configuration"

    ''' <summary>
    ''' Validates the Configuration for the given databasenumber.
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="oCheckData">contains the checktypes, files, database tables, which should checked</param>
    ''' <param name="oProgress"></param>
    ''' <returns></returns>
    Public Function CheckSystemConfiguration(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional oProgress As clProgressCallback = Nothing) As Boolean
        ' Starts as True; each check is folded in with If(check, bResult, False), so one failing
        ' check makes the result False for good, e.g. True, False, True gives False.
        Dim bResult As Boolean = True


#Region "Erstellen der Fehlerliste"

        ' Reserves fifteen progress steps for the checks below.
        If oProgress IsNot Nothing Then oProgress.ProgressMax += 15

        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))
        ' On abort the result so far is returned, which can still be True although later checks
        ' did not run.
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        'Collects all Reports without report group
        bResult = If(CheckEmptyReportGroup(oDataBlock, oCheckData, oProgress), bResult, False)

        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        'Collects all Report groups without main group
        bResult = If(CheckEmptyReportMainGroup(oDataBlock, oCheckData, oProgress), bResult, False)

        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        'ReportApplicationGroup
        bResult = If(CheckReportGroups(oDataBlock, oCheckData, oProgress), bResult, False)

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        'Reports
        bResult = If(CheckReports(oDataBlock, oCheckData, oProgress), bResult, False)

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        'C# scripts which are not compiled
        If oCheckData.CompileNetScripts Then
            If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

            ' .NET scripts are only checked when the check data asks for compilation; the
            ' JavaScript check below follows the same rule.
            bResult = If(CheckDotNetScripts(oDataBlock, oCheckData, oProgress), bResult, False)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult
        End If

        'JavaScripts
        If oCheckData.CompileJavaScripts Then
            If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

            bResult = If(CheckJavaScripts(oDataBlock, oCheckData, oProgress), bResult, False)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult
        End If

        'Update Processflows
        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        ' The checks from here on run regardless of the compile flags in the check data.
        bResult = If(CheckProcesses(oDataBlock, oCheckData, oProgress), bResult, False)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult


        'CheckCMSInheritedPaths
        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckCMSData(oDataBlock, oCheckData, oProgress), bResult, False)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        'CheckSystemSettings (Parameter aller Personen)
        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckKeys(oDataBlock, oCheckData, oProgress), bResult, False)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckOwner(oDataBlock, oCheckData, oProgress), bResult, False)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckConfigPath(oDataBlock, oCheckData, oProgress), bResult, False)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        ' Check translations
        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckTranslationsMimevelOnline(oDataBlock, oCheckData, oProgress), bResult, False)
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

        ' Check select options
        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckSelectOptionsMimevelOnline(oDataBlock, oCheckData, oProgress), bResult, False)


        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckGitRepository(oDataBlock, oCheckData, oProgress, Nothing, False), bResult, False)

        If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))

        bResult = If(CheckLookuplistsGeneral(oDataBlock, oCheckData, oProgress, Nothing, False), bResult, False)

#End Region

        ' False if any check reported a problem; the details are in the error records added to
        ' oCheckData.
        Return bResult
    End Function

    ''' <summary>
    ''' Collects all Reports without report group
    ''' </summary>
    ''' <param name="oDataBlock">datablock, connected to database system</param>
    ''' <param name="oCheckData">contains the checktypes, files, database tables, which should checked</param>
    ''' <param name="oProgress">Progress Indicator, which is Informed about the current state of the check</param>
    ''' <returns>False, if reports without report group were found</returns>
    Private Function CheckEmptyReportGroup(oDataBlock As clDataBlock, oCheckData As clConfigCheck, oProgress As clProgressCallback) As Boolean
        ' True until the first report without a report group is found.
        Dim bResult As Boolean = True

        ' Selects only the fields needed for the message; reports qualify when field 90697 is
        ' empty or null.
        Dim sqlReports As New clSQLQueryNew(xtbl.RE.Table, 0)
        sqlReports.Fields.AddRange({"90000", "90001", "90999"})
        sqlReports.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("90697"))

        For Each oReportRowData In sqlReports.GetRowDataList(oDataBlock)
            ' On abort the result so far is returned, False only if an error was already recorded.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

            ' One error record per report, with the report name from field 90001, its WebFullID
            ' and its identifier.
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.EmptyReportGroup, _TF("Im Bericht {0} ist keine Berichtsgruppe hinterlegt ({1})", oReportRowData.FieldData("90001").ValueString, oReportRowData.WebFullID), oReportRowData.Identifier))
            bResult = False
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Records one EmptyMainReportGroup error for each report group whose field 97801 is empty or
    ''' null, and returns False when at least one was found; an abort returns the result so far.
    ''' </summary>
    Private Function CheckEmptyReportMainGroup(oDataBlock As clDataBlock, oCheckData As clConfigCheck, oProgress As clProgressCallback) As Boolean
        Dim bResult As Boolean = True

        Dim sqlReportGroups As New clSQLQueryNew(xtbl.RG.Table, 0)
        sqlReportGroups.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("97801"))

        For Each oReportGroupRowData In sqlReportGroups.GetRowDataList(oDataBlock)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bResult

            ' The message names the group by its Key and WebFullID, and the identifier is stored
            ' with the error.
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.EmptyMainReportGroup, _TF("In der Berichtsgruppe {0} ist keine Hauptgruppe gewählt  ({1})", oReportGroupRowData.Key, oReportGroupRowData.WebFullID), oReportGroupRowData.Identifier))
            bResult = False
        Next

        Return bResult
    End Function

#End Region

End Module
