' Moves configuration rows between installations and keeps mandator configuration in step with a
' Git repository reached through clGitlabApi. ChangeOwnerInConfigurationRow rewrites owner values,
' embedded identifiers and owner-bearing text throughout a row tree, so rows from different
' databases can be compared. On export, GetElements collects the local elements, adds or refreshes
' the MandatorConfig.xml element, and then drops elements the mandator configuration disallows for
' Settings.UID. CommitLocalConfigChanges pushes changed elements, one configuration type at a
' time. SetMandatorConfig fills the shared mColMandatorConfigurations, mColAllowedMandatorElements
' and mColUnAllowedMandatorElements dictionaries; when a table key is missing there, the export
' filters remove nothing and a fresh configuration is built from the database.
' ApplyMandatorConfiguration writes mandator lists from a repository file into database rows
' during import.
Imports System.Xml
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports OutputPro.Core
Imports mimevel.apiclient
Imports eAgentur.Net.Tools
Imports System.Text.RegularExpressions
Imports eAgentur.Meldewesen
Imports mimevel.common.Enumerations

Partial Public Module mdConfigurationManagement
#Region "Collections"

#End Region

    ''' <summary>
    ''' Da die Dateien nun mandantenabhängig sind, wird für den Vergleich der Konfig die ROW UID ersetzt (PK),
    ''' die sich bei jeder Datenbank ändert.
    ''' </summary>
    Public Function ChangeOwnerInConfigurationRow(ByRef oRow As clRowData, ByVal strNewOwner As String) As clRowData
        ' The old owner is captured before anything changes, because the CMS branch below still
        ' needs it to find old-owner prefixes after oRow.Owner has been overwritten.
        Dim strOldOwner As String = oRow.Owner

        ' Rows of product, mandator or mandant tables keep their Owner here. When strNewOwner is
        ' not ConfigurationOwner, other tables take an owner chosen by owner type: Vertrieb takes
        ' Settings.UID, System and mimevel take fixed names, and any other type is left as it is.
        ' When strNewOwner equals ConfigurationOwner, the row simply takes strNewOwner.
        If Not oRow.Table.OwnerType = enOwnerType.enOwnerProdukt AndAlso
                Not oRow.Table.OwnerType = enOwnerType.enOwnerMandator AndAlso
                Not oRow.Table.OwnerType = enOwnerType.enOwnerMandant Then
            If strNewOwner <> ConfigurationOwner Then
                Select Case oRow.Table.OwnerType
                    Case enOwnerType.enOwnerVertrieb
                        oRow.Owner = Settings.UID
                    Case enOwnerType.enOwnerSystem
                        oRow.Owner = "System"
                    Case enOwnerType.enOwnerMimevel
                        oRow.Owner = "mimevel"
                End Select
            Else
                oRow.Owner = strNewOwner
            End If
        ElseIf oRow.Table.OwnerType.IsAnyOf(enOwnerType.enOwnerProdukt, enOwnerType.enOwnerMandant, enOwnerType.enOwnerMandator) AndAlso
                oRow.ContainsField(oRow.TableID & "724") Then
            ' Product, mandant and mandator tables carry their owner in the field named TableID
            ' plus "724" (for table "21", field "21724"). That field gets the same Settings.UID or
            ' strNewOwner choice, while oRow.Owner stays untouched.
            If strNewOwner <> ConfigurationOwner Then
                oRow.SetFieldData(oRow.TableID & "724", Settings.UID, False)
            Else
                oRow.SetFieldData(oRow.TableID & "724", strNewOwner, False)
            End If

        End If


        ' Each TrippleKeyOwnerFields pair names an owner field and a field that holds the table ID
        ' of the referenced row. The owner field follows the same rules as above, judged by the
        ' referenced table's owner type, and only when both fields exist and are filled.
        For Each oField As KeyValuePair(Of String, String) In TrippleKeyOwnerFields
            If oRow.ContainsField(oField.Key) AndAlso oRow.ContainsField(oField.Value) Then
                If Not oRow.FieldData(oField.Key, Nothing).Empty Then
                    If Not oRow.FieldData(oField.Value, Nothing).Empty Then
                        Dim TableID As String = oRow.FieldData(oField.Value, Nothing).ValueString
                        If Not TableMap(TableID).OwnerType = enOwnerType.enOwnerProdukt AndAlso
                            Not TableMap(TableID).OwnerType = enOwnerType.enOwnerMandator AndAlso
                            Not TableMap(TableID).OwnerType = enOwnerType.enOwnerMandant Then
                            If strNewOwner <> ConfigurationOwner Then
                                Select Case TableMap(TableID).OwnerType
                                    Case enOwnerType.enOwnerVertrieb
                                        oRow.SetFieldData(oField.Key, Settings.UID, False)
                                    Case enOwnerType.enOwnerSystem
                                        oRow.SetFieldData(oField.Key, "System", False)
                                    Case enOwnerType.enOwnerMimevel
                                        oRow.SetFieldData(oField.Key, "mimevel", False)
                                End Select
                            Else
                                oRow.SetFieldData(oField.Key, strNewOwner, False)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' The table-specific fixups below run after oRow.Owner has been set, so the UID
        ' replacement helpers already receive the new owner.
        If oRow.TableID = "91" AndAlso oRow.ContainsField("91001") Then
            'X-Formndefinitionen
            If Not oRow.FieldData("91001", Nothing).Empty Then
                Try
                    Dim oForm As New clCustomForm
                    Dim oXMLDocument As XmlDocument
                    ' Content that looks like XML is parsed first so that malformed markup throws
                    ' here. The catch then logs it, and field 91001 keeps its old value because
                    ' SetFieldData is never reached.
                    If oRow.FieldData("91001", Nothing).ValueString.StartsWith("<?xml") OrElse
                        (oRow.FieldData("91001", Nothing).ValueString.StartsWithCI("<xform version") AndAlso
                        oRow.FieldData("91001", Nothing).ValueString.EndsWith(">"c)) Then
                        oXMLDocument = New XmlDocument
                        oXMLDocument.LoadXml(oRow.FieldData("91001", Nothing).ValueString)
                    End If
                    oForm.Xml = oRow.FieldData("91001", Nothing).ValueString
                    ' Forms whose flow type in field 91802 is path, branch or sub-form are written
                    ' back without UID replacement. All other forms have every code tag and the
                    ' XForm markup itself rewritten for the new owner.
                    If oRow.FieldData("91802", Nothing).ValueInteger.IsAnyOf(enFormFlowType.enPfad, enFormFlowType.enBranch, enFormFlowType.enSubForm) Then


                    Else
                        Dim dictData As New Dictionary(Of String, String)
                        For Each kvpTag As KeyValuePair(Of String, String) In oForm.GetCodeTags
                            dictData(kvpTag.Key) = ReplaceUIDInWebScript(kvpTag.Value, oRow.Owner)
                        Next

                        oForm.SetCodeTags(dictData)

                        oForm.Xml = ReplaceUIDInXForm(oForm.Xml, oRow.Owner)
                    End If

                    ' In every branch the stored value is taken from oForm.Xml rather than from
                    ' the original field string.
                    oRow.SetFieldData(New clRowData.clFieldData("91001", oForm.Xml))

                Catch ex As Exception
                    ' Errors are logged with the row key and not rethrown, so the remaining fixups
                    ' and the sub-rows are still processed.
                    LogException("mdConfigurationManagement:ChangeOwnerInConfigurationRow " & oRow.Key, ex)
                End Try

            End If
        ElseIf oRow.TableID = "90" Then
            'Vorlagensammlung
            If oRow.ContainsField("90813") Then
                If Not oRow.FieldData("90813", Nothing).Empty Then
                    Dim arrIdentifier As New List(Of String)
                    ' Field 90813 holds identifiers separated by semicolons, commas or line
                    ' breaks, and empty pieces are dropped. The list is rejoined with commas only,
                    ' so "a;b" plus a line break plus "c" becomes "a,b,c" even when no owner
                    ' changes.
                    For Each strIdentifier As String In oRow.FieldData("90813", Nothing).ValueString.Split(New Char() {";"c, ","c, ControlChars.Cr, ControlChars.Lf},
                                                                                                           StringSplitOptions.RemoveEmptyEntries)
                        Dim stIdentifier As clRowIdentifier = Nothing
                        ' Only tab-containing entries are treated as serialized clRowIdentifier
                        ' values; plain entries are kept unchanged. For Vertrieb tables the owner
                        ' becomes strNewOwner itself, not Settings.UID as in the rules above.
                        If strIdentifier.Contains(ControlChars.Tab) Then
                            stIdentifier = clRowIdentifier.DeSerialize(strIdentifier)
                            If stIdentifier.Table.OwnerType = enOwnerType.enOwnerVertrieb Then
                                stIdentifier.Owner = strNewOwner

                            End If
                            strIdentifier = stIdentifier.Serialize
                        End If
                        arrIdentifier.Add(strIdentifier)
                    Next
                    oRow.SetFieldData("90813", String.Join(",", arrIdentifier.ToArray), False)
                End If
            End If
        ElseIf oRow.TableID = "9H" Then
            'CMS
            If oRow.ContainsField("9H800") Then
                ' Every "<old owner>_" prefix becomes "<new owner>_"; with owners "A" and "B",
                ' "A_logo" becomes "B_logo".
                oRow.SetFieldData(New clRowData.clFieldData("9H800", oRow.FieldData("9H800", Nothing).ValueString.Replace(strOldOwner & "_", oRow.Owner & "_")))
            End If

            If oRow.ContainsField("9H801") Then
                oRow.SetFieldData(New clRowData.clFieldData("9H801", ReplaceUIDInWebScript(oRow.FieldData("9H801", Nothing).ValueString, oRow.Owner)))
            End If
        ElseIf oRow.TableID = "29" Then
            If oRow.ContainsField("29650") Then
                ' Field 29650 is swapped between ConfigurationOwner and Settings.UID in either
                ' direction; any other value is left alone.
                If oRow.FieldData("29650", Nothing).ValueString.Equals(ConfigurationOwner) Then
                    oRow.SetFieldData(New clRowData.clFieldData("29650", Settings.UID))
                ElseIf oRow.FieldData("29650", Nothing).ValueString.Equals(Settings.UID) Then
                    oRow.SetFieldData(New clRowData.clFieldData("29650", ConfigurationOwner))
                End If
            End If
        ElseIf oRow.TableID = "7Q" Then
            ' The identifier is cloned so that setting oHost.Owner does not change the row's own
            ' identifier. The owner given to oClient's constructor is overwritten in both branches
            ' below.
            Dim oHost As clRowIdentifier = oRow.Identifier.Clone

            Dim oClient As New clRowIdentifier(oHost.Key, strNewOwner, "7Q")

            ' The host's WebFullID in field 7Q801 is replaced by the client's. Leaving the
            ' configuration owner maps ConfigurationOwner to Settings.UID, and returning to it
            ' maps Settings.UID back to ConfigurationOwner.
            If strNewOwner <> ConfigurationOwner Then
                oHost.Owner = ConfigurationOwner
                oClient.Owner = Settings.UID
                oRow.SetFieldData("7Q801", oRow.FieldData("7Q801", Nothing).ValueString.Replace(oHost.WebFullID, oClient.WebFullID), False)
            Else
                oHost.Owner = Settings.UID
                oClient.Owner = ConfigurationOwner

                oRow.SetFieldData("7Q801", oRow.FieldData("7Q801", Nothing).ValueString.Replace(oHost.WebFullID, oClient.WebFullID), False)
            End If
        End If

        ' Sub-rows are processed recursively with the same new owner, so the whole row tree is
        ' rewritten. The object that was passed in is returned.
        For Each oSubRow As clRowData In oRow.SubRows

            ChangeOwnerInConfigurationRow(oSubRow, strNewOwner)

        Next

        Return oRow

    End Function

#Region "Init: Export"
    ''' <summary>
    ''' Anzeigen aller Konfigurationselmementde, die Unterschiede zwischen DB und repository aufweissen
    ''' </summary>
    ''' <param name="oDataBlock">die aktuelle Datenbankverbindung</param>
    ''' <param name="oGit">das aktuelle Gitlab Repository</param>
    ''' <param name="oProgress">eine optionaler Fortschrittigsbalken</param>
    Friend Function GetElements(oDataBlock As clDataBlock, oParentForm As clFormWrapper, oConfigType As enConfigType, ByRef oErrors As clMassError(Of clConfigurationElement), oGit As clGitlabApi, oProgress As clProgressCallback, Optional bWithRenames As Boolean = False) As List(Of clConfigurationElement)
        Dim arrElements As New List(Of clConfigurationElement)

        ' A progress run already started by a caller is reused and only extended; otherwise it
        ' starts with a maximum of 1. In both cases two further steps are added, so a fresh run
        ' ends with a maximum of 3.
        If oProgress.Running = False AndAlso oProgress.IsPaused = False Then
            oProgress.Start() 'jedes Element 1 + insgesamt 2 Steps (1 für hinzufügen, 1 für commit)
            oProgress.ProgressMax = 1
        End If
        oProgress.ProgressMax += 2

        ' A user cancel, detected before or after the work, returns an empty list instead of
        ' partial results.
        If oProgress.UserTerminated Then
            Return New List(Of clConfigurationElement)
        Else

            Dim regExpLanguageMapper As New Regex(i18nPathpattern)


            Dim lCurrentTicks As Long = MakeLong(Date.UtcNow.Ticks / 10000)

            ' Order matters here: ImportGitHash runs before the local elements are read, then the
            ' mandator configuration element is added, and only then are disallowed elements
            ' removed.
            ImportGitHash(oDataBlock, oProgress, oGit, False)

            arrElements.AddRange(GetLocalConfigElements(oDataBlock, oConfigType, oGit.Branch, bWithRenames))

            AddMandatorConfigToConfigurationElements(oDataBlock, arrElements, oConfigType)

            RemoveUnAllowedElementsFromConfiguration(oConfigType, arrElements)

            If oProgress.UserTerminated Then
                Return New List(Of clConfigurationElement)
            Else
                Return arrElements
            End If
        End If
    End Function


#End Region


#Region "Export:"

    ''' <summary>
    ''' Commits local configuration changes to the customer repository on the branch given or
    ''' derived from the environment.
    ''' </summary>
    Public Sub CommitLocalConfigChanges(oDataBlock As clDataBlock, Optional strBranchToCommit As String = Nothing, Optional dSince As Date? = Nothing)


        ' Without an explicit branch the environment picks one: development commits nothing,
        ' staging targets "dev", and every other environment targets "master".
        If IsEmpty(strBranchToCommit) Then
            Select Case Settings.DBProps.Environment
                Case enEnvironmentType.DEV
                    Return
                Case enEnvironmentType.STAGING
                    strBranchToCommit = "dev"
                Case Else
                    strBranchToCommit = "master"
            End Select
        End If


        ' A "master" branch, whether passed in or derived, is compared case-insensitively and
        ' rejected outside production.
        If strBranchToCommit.EqualsCI("master") AndAlso Not Settings.DBProps.Environment = enEnvironmentType.PRODUCTION Then
            Throw New clLocalizedException("Commits in den master Branch sind nur aus dem Produktivsystem erlaubt")
        End If
        Dim objLicenseData As LicenseDataClient = GetLicenseData()
        ' The repository owner falls back to Settings.UID when ConfigurationRepositoryOwner is
        ' empty.
        Dim oLocalGitlab As New clGitlabApi(objLicenseData.ConfigurationApiUrl,
                                            objLicenseData.ConfigurationApiKey,
                                            If(String.IsNullOrEmpty(Settings.DBProps.ConfigurationRepositoryOwner.Value), Settings.UID, Settings.DBProps.ConfigurationRepositoryOwner.Value),
                                            strBranchToCommit,
                                            "customer")

        'Anmeldung testen:
        Try
            ' A head request checks the API URL and key before any work starts. API errors are
            ' rethrown as MimevelException with the same message.
            oLocalGitlab.GetRepositoryHead()
        Catch ex As APIClientException
            Throw New mimevel.common.Exceptions.MimevelException(ex.Message)
        End Try
        Dim strCommitMessage As String = "Autocommit der lokalen Änderungen aus dem "

        ' Any environment other than staging or development is labelled as the production system
        ' in the commit message.
        Select Case Settings.DBProps.Environment
            Case enEnvironmentType.STAGING
                strCommitMessage &= "Testsystem"
            Case enEnvironmentType.DEV
                strCommitMessage &= "Entwicklungssystem"
            Case Else
                strCommitMessage &= "Produktivsystem"

        End Select


        ' Each configuration type except whole-config and none is pushed separately, so a run can
        ' make one push for each type that has changes.
        For Each eConfigType As enConfigType In System.Enum.GetValues(GetType(enConfigType))
            If Not eConfigType.IsAnyOf(enConfigType.enWholeConfig, enConfigType.enNone) Then
                Dim lstElements As List(Of clConfigurationElement) = GetLocalConfigElements(oDataBlock, eConfigType, strBranchToCommit, False)

                ' Elements of table "XX" are excluded. With dSince set, only elements modified
                ' strictly after it remain.
                lstElements = lstElements.Where(Function(oEntry) oEntry.TableID <> "XX" AndAlso (Not dSince.HasValue OrElse oEntry.Modified > dSince.Value)).ToList()

                If Not lstElements Is Nothing AndAlso lstElements.Count > 0 Then

                    ' The asynchronous push runs on the thread pool and is waited on, so types are
                    ' pushed one after another. A failure surfaces from Wait and stops the
                    ' remaining types.
                    Dim tskCommit As Task = Task.Run(Async Function()
                                                         Await oLocalGitlab.PushLocalChangesToRemote(strCommitMessage, lstElements)
                                                     End Function)
                    tskCommit.Wait()
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Es muss an dieser Stelle wohl eine Liste aus Tabellierter Mandanten und Tabellierten Produkten entstehen
    ''' </summary>
    Private Sub AddMandatorConfigToConfigurationElements(oDataBlock As clDataBlock, arrElements As List(Of clConfigurationElement), oConfigType As enConfigType)

        Dim strFileName As String = Nothing

        Dim oMandatorConfig As clMandatorConfiguration = Nothing

        ' System and product configuration each have one MandatorConfig.xml. A cached
        ' configuration is used only when its UID differs from Settings.UID. Otherwise, or when
        ' there is no cache entry, it is built from the database, so the owning installation
        ' exports its current data.
        Select Case oConfigType

            Case enConfigType.enSystemConfig
                'Systemkonfiguration:
                strFileName = TablePathMapping(xtbl.GS.Table) & "/MandatorConfig.xml"
                If mColMandatorConfigurations.ContainsKey(xtbl.GS.Table) AndAlso Not Settings.UID.Equals(mColMandatorConfigurations(xtbl.GS.Table).UID) Then
                    oMandatorConfig = mColMandatorConfigurations(xtbl.GS.Table)
                Else
                    oMandatorConfig = New clMandatorConfiguration(oDataBlock, xtbl.GS.Table)
                End If
            Case enConfigType.enProductConfig
                'Produktkonfiguration:
                strFileName = "ixberen/product/MandatorConfig.xml"

                If mColMandatorConfigurations.ContainsKey(xtbl.PR.Table) AndAlso Not Settings.UID.Equals(mColMandatorConfigurations(xtbl.PR.Table).UID) Then
                    oMandatorConfig = mColMandatorConfigurations(xtbl.PR.Table)
                Else
                    oMandatorConfig = New clMandatorConfiguration(oDataBlock, xtbl.PR.Table)
                End If
            Case Else
                'keine Mandatorenkonfig
                strFileName = Nothing
        End Select


        ' Nothing is exported when the configuration has no entries. An element already listed
        ' under this file name is updated. A new element is created only when the Config_Mandators
        ' lookup holds at least one entry whose key is not Settings.UID.
        If IsNotEmpty(strFileName) AndAlso Not oMandatorConfig Is Nothing AndAlso oMandatorConfig.Configs.Length > 0 Then
            'Es wird je Dateninhalt eine Config geben (Geschäftleitung, Buchhaltung)
            Dim oElement As clConfigurationElement = arrElements.Where(Function(oEntry As clConfigurationElement) oEntry.FileName = strFileName).FirstOrDefault
            'vorher checken, ob es mehrere Lookup Einträge der Mandanten gibt
            If oElement Is Nothing AndAlso Not mdGlobals.LookupList.GetList("Config_Mandators", False, "") Is Nothing Then
                Dim lstMandators As List(Of clLookupList.clLookupEntry) = mdGlobals.LookupList.GetList("Config_Mandators", False, "")

                Dim lstVisibleMandators As List(Of clLookupList.clLookupEntry) = lstMandators.FindAll(Function(oEntry) oEntry.Key <> Settings.UID)

                If lstVisibleMandators.Count > 0 Then
                    'es gibt weitere Mandaten in der Textvorlage
                    oElement = New clConfigurationElement
                    arrElements.Add(oElement)
                End If
            End If
            If Not oElement Is Nothing Then
                oElement.FileNameLocal = strFileName
                oElement.DataLocal = clMandatorConfiguration.ToXML(oMandatorConfig)
                ' The hash is taken over UTF-8 bytes with CRLF turned into LF. This is the LF form
                ' that ApplyMandatorConfiguration reads back from Git before restoring CRLF.
                oElement.HashLocal = clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(oElement.GetLocalXML(oDataBlock).Replace(ControlChars.CrLF, ControlChars.Lf)))
            End If
        End If
    End Sub


#End Region

#Region "Init:"

    ''' <summary>
    ''' Requests the system MandatorConfig.xml only to learn whether it exists; the returned bytes
    ''' are discarded. A 404 ends quietly and any other API error is rethrown. DebuggerStepThrough
    ''' makes the debugger step over this method.
    ''' </summary>
    <DebuggerStepThrough>
    Private Sub InitMandatorConfig(oGit As clGitlabApi)
        Dim strFileName As String = TablePathMapping(xtbl.GS.Table) & "/MandatorConfig.xml"
        Try
            oGit.GetFileByFilePath(strFileName)
        Catch ex As APIClientException
            If ex.StatusCode.HasValue AndAlso ex.StatusCode.Value = 404 Then
                'ausgeben über Funktion: AddMandatorConfigToConfigurationElements
                Return
            Else
                Throw
            End If
        End Try

        strFileName = TablePathMapping(xtbl.PR.Table) & "/MandatorConfig.xml"

    End Sub


#End Region

#Region "Flags"

    ''' <summary>
    ''' Downloads and parses a MandatorConfig.xml and checks that its entity maps to the table
    ''' expected for the type: "2A" for system, "21" for product. If it does, the configuration is
    ''' cached under the GS or PR table key, together with the elements allowed and disallowed for
    ''' Settings.UID. Other types and mismatching entities leave the caches untouched, and download
    ''' or parse errors propagate.
    ''' </summary>
    Private Sub SetMandatorConfig(oGit As clGitlabApi, oConfigType As enConfigType, strFileName As String)
        Dim bytDocument As Byte() = oGit.GetFileByFilePath(strFileName)

        Dim oMandatorConfig As clMandatorConfiguration = clMandatorConfiguration.FromXML(System.Text.Encoding.UTF8.GetString(bytDocument))

        Select Case oConfigType
            Case enConfigType.enSystemConfig
                'Systemkonfiguration:
                If TableMap.FindTable(oMandatorConfig.Entity).TableID = "2A" Then
                    mColMandatorConfigurations(xtbl.GS.Table) = oMandatorConfig
                    mColAllowedMandatorElements(xtbl.GS.Table) = oMandatorConfig.MandatorElements(Settings.UID)
                    mColUnAllowedMandatorElements(xtbl.GS.Table) = oMandatorConfig.UnAllowedMandatorElements(Settings.UID)
                End If

            Case enConfigType.enProductConfig

                If TableMap.FindTable(oMandatorConfig.Entity).TableID = "21" Then
                    mColMandatorConfigurations(xtbl.PR.Table) = oMandatorConfig
                    mColAllowedMandatorElements(xtbl.PR.Table) = oMandatorConfig.MandatorElements(Settings.UID)
                    mColUnAllowedMandatorElements(xtbl.PR.Table) = oMandatorConfig.UnAllowedMandatorElements(Settings.UID)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Entfernt unerlaubte/nicht verwendete Datensätze aus dem Rückgabearry, so dass das Dialog aktiviert wird
    ''' </summary>
    Private Sub RemoveUnAllowedElementsFromConfiguration(oConfigType As enConfigType, arrElements As List(Of clConfigurationElement))
        ' Removal happens only when a cached configuration exists for the relevant table and its
        ' disallowed list is non-empty. SetMandatorConfig fills the allowed and disallowed
        ' dictionaries together under the same key.
        Select Case oConfigType
            Case enConfigType.enSystemConfig
                If mColAllowedMandatorElements.ContainsKey(xtbl.GS.Table) AndAlso Not mColUnAllowedMandatorElements(xtbl.GS.Table) Is Nothing AndAlso mColUnAllowedMandatorElements(xtbl.GS.Table).Count > 0 Then
                    Dim arrUnAllowedElements As New List(Of String)
                    For Each strUnAllowedElement As String In mColUnAllowedMandatorElements(xtbl.GS.Table)
                        ' System entries are matched by exact file name: a disallowed "abc"
                        ' removes only "<GS path>/abc.xml".
                        arrUnAllowedElements.Add(TablePathMapping(xtbl.GS.Table) & "/" & strUnAllowedElement & ".xml")
                    Next

                    arrElements.RemoveAll(Function(strFile As clConfigurationElement) arrUnAllowedElements.Contains(strFile.FileName))
                End If

            Case enConfigType.enProductConfig

                If mColAllowedMandatorElements.ContainsKey(xtbl.PR.Table) AndAlso Not mColUnAllowedMandatorElements(xtbl.PR.Table) Is Nothing AndAlso mColUnAllowedMandatorElements(xtbl.PR.Table).Count > 0 Then
                    Dim arrUnAllowedElements As New List(Of String)
                    For Each strUnAllowedElement As String In mColUnAllowedMandatorElements(xtbl.PR.Table)
                        ' The trailing slash limits removal to that element's folder: "abc"
                        ' removes "ixberen/product/abc/x.xml" but not
                        ' "ixberen/product/abcd/x.xml".
                        arrUnAllowedElements.Add(ProductConfigurationBasePath & strUnAllowedElement & "/")
                    Next

                    ' Find returns the first prefix the file name starts with, or Nothing. IndexOf
                    ' of Nothing gives -1, so an element is removed exactly when some prefix
                    ' matches.
                    arrElements.RemoveAll(Function(strFile As clConfigurationElement) arrUnAllowedElements.IndexOf(arrUnAllowedElements.Find(Function(strFileCheck As String) strFile.FileName.StartsWith(strFileCheck))) >= 0)

                End If

            ' Accounting and CMS configurations are filtered by the product (PR) disallowed list,
            ' and accounting elements are matched under their own base path.
            Case enConfigType.enAccountingConfig

                If mColAllowedMandatorElements.ContainsKey(xtbl.PR.Table) AndAlso Not mColUnAllowedMandatorElements(xtbl.PR.Table) Is Nothing AndAlso mColUnAllowedMandatorElements(xtbl.PR.Table).Count > 0 Then
                    Dim arrUnAllowedElements As New List(Of String)
                    For Each strUnAllowedElement As String In mColUnAllowedMandatorElements(xtbl.PR.Table)
                        arrUnAllowedElements.Add(AccountingConfigurationBasePath & strUnAllowedElement & "/")
                    Next

                    arrElements.RemoveAll(Function(strFile As clConfigurationElement) arrUnAllowedElements.IndexOf(arrUnAllowedElements.Find(Function(strFileCheck As String) strFile.FileName.StartsWith(strFileCheck))) >= 0)

                End If
            Case enConfigType.enCMSConfig

                If mColAllowedMandatorElements.ContainsKey(xtbl.PR.Table) AndAlso Not mColUnAllowedMandatorElements(xtbl.PR.Table) Is Nothing AndAlso mColUnAllowedMandatorElements(xtbl.PR.Table).Count > 0 Then
                    Dim arrUnAllowedElements As New List(Of String)
                    For Each strUnAllowedElement As String In mColUnAllowedMandatorElements(xtbl.PR.Table)
                        arrUnAllowedElements.Add(ProductConfigurationBasePath & strUnAllowedElement & "/")
                    Next

                    arrElements.RemoveAll(Function(strFile As clConfigurationElement) arrUnAllowedElements.IndexOf(arrUnAllowedElements.Find(Function(strFileCheck As String) strFile.FileName.StartsWith(strFileCheck))) >= 0)

                End If

                ' CMS files of the system table are also removed, matched by prefix against "<GS
                ' path>/cms/cms_" plus the beautified element name and ".xml".
                If mColAllowedMandatorElements.ContainsKey(xtbl.GS.Table) AndAlso Not mColUnAllowedMandatorElements(xtbl.GS.Table) Is Nothing AndAlso mColUnAllowedMandatorElements(xtbl.GS.Table).Count > 0 Then
                    Dim arrUnAllowedElements As New List(Of String)
                    For Each strUnAllowedElement As String In mColUnAllowedMandatorElements(xtbl.GS.Table)
                        arrUnAllowedElements.Add(TablePathMapping(xtbl.GS.Table) & "/cms/cms_" & BeautifyName(strUnAllowedElement, True) & ".xml")
                    Next

                    arrElements.RemoveAll(Function(strFile As clConfigurationElement) arrUnAllowedElements.IndexOf(arrUnAllowedElements.Find(Function(strFileCheck As String) strFile.FileName.StartsWith(strFileCheck))) >= 0)

                End If

        End Select
    End Sub

#End Region

#Region "Import"

    ''' <summary>
    ''' Imports a changed MandatorConfig.xml by reading the blob through its Git hash. It writes a
    ''' comma-separated mandator list into field 2A809 of system rows or field 21406 of product
    ''' rows, one row per configuration entry. Nothing happens when the change has no server file
    ''' name or the blob is empty.
    ''' </summary>
    Private Sub ApplyMandatorConfiguration(oDataBlock As clDataBlock, oBulk As clRowObjectsBulk, oGit As clGitlabApi, oChange As clConfigurationElement)

        If IsNotEmpty(oChange.FileNameServer) Then
            ' The LF form used for hashing on export is turned back into CRLF before parsing.
            Dim strXML As String = System.Text.Encoding.UTF8.GetString(oGit.GetFile(oChange.HashGit)).Replace(ControlChars.Lf, ControlChars.CrLF)
            If IsNotEmpty(strXML) Then

                Dim oMandatorConfig As clMandatorConfiguration = clMandatorConfiguration.FromXML(strXML)

                Dim oTableMandatorDest As mdFieldmap.TableMap.Entry = TableMap.FindTable(oMandatorConfig.Entity)


                Dim oFieldMandatorList As mdFieldmap.FieldMap.Entry = Nothing
                Select Case oTableMandatorDest.TableID
                    Case "2A"
                        oFieldMandatorList = FieldMap.Item("2A809")
                    Case "21"
                        oFieldMandatorList = FieldMap.Item("21406")

                End Select

                For Each oMandator As clMandatorConfiguration.clMandatorConfigurationElement In oMandatorConfig.Configs
                    'Mandanten werden getrennt abgespeichert:
                    '1-X Mandanten als Liste

                    Dim oRowDest As clRowData = Nothing
                    Select Case oTableMandatorDest.TableID
                        Case "2A"
                            ' System rows are looked up by key alone, while product rows use the
                            ' key as both key and owner.
                            oRowDest = oDataBlock.QueryRow(New clRowIdentifier(oMandator.Key, xtbl.GS.Table), False)
                        Case "21"
                            oRowDest = oDataBlock.QueryRow(New clRowIdentifier(oMandator.Key, oMandator.Key, xtbl.PR.Table), False)

                    End Select

                    ' Installations other than the owner get the owner UID plus their own: config
                    ' UID "A" read on installation "B" gives "A,B". The owning installation
                    ' instead writes the entry's full mandator list.
                    Dim arrMandators As String() = {oMandatorConfig.UID, Settings.UID}

                    If Settings.UID.Equals(oMandatorConfig.UID) Then
                        'bei der owner Sicht den Mandator wechseln
                        arrMandators = oMandator.Mandator
                    End If

                    ' Existing ready rows are updated and queued via SaveBulk. Rows missing from
                    ' the database, or still prepared for adding, are looked up among the bulk's
                    ' pending additions by key and updated in place without SaveBulk. Rows in any
                    ' other status are not touched.
                    If Not oFieldMandatorList Is Nothing AndAlso Not oRowDest Is Nothing AndAlso oRowDest.Status = clRowData.enRowStatus.enReady Then
                        'nur überschreiben, wenn die daten bereits vorhanden sind
                        oRowDest.SetFieldData(oFieldMandatorList, String.Join(",", arrMandators))
                        oRowDest.SaveBulk(oBulk)

                    ElseIf oRowDest Is Nothing OrElse oRowDest.Status = clRowData.enRowStatus.enPreparedForAdding Then
                        oRowDest = oBulk.AddNewList.Find(Function(oRowTupel As Tuple(Of clRowData, Action(Of clRowData))) oRowTupel.Item1.Identifier = New clRowIdentifier(oMandator.Key))?.Item1
                        If Not oRowDest Is Nothing Then
                            oRowDest.SetFieldData(oFieldMandatorList, String.Join(",", arrMandators))
                        End If
                    End If

                Next

            End If
        End If
    End Sub


#End Region

#Region "Renames"


#End Region

End Module
