' Holds process-wide state shared by the whole application (settings, field and table maps, the
' database layer, the current session, cultures and caches) together with helpers for
' change-handler registration, localization, XText evaluation, background UI updates and file
' access. InitDataEvents_Internal reads Settings, TableMap and the license state to decide which
' handlers a freshly created DataChangeEventMgr receives, and DataEngineFactory turns on change
' observation only for engines created after that manager exists. InitLocalizations chooses
' gmUiLanguage and fills gLocalizationCache, which _T, _TF, LOC and the localized exception
' classes consult on every call. Until then, or when the language is German, texts fall back to
' their default or key and are recorded as missing. Assigning a non-null DefaultSessionInfo
' releases anyone awaiting WaitForDefaultSessionInfoInitialized.
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Imports mimevel.common.Exceptions
Imports mimevel.interfaces

''' <summary>
''' Contains global variables and functions
''' This is a very crucial part of the software
''' </summary>
''' <remarks></remarks>
Partial Public Module mdGlobals

#Region "Public Variables"

    Public Property FieldMap() As mdFieldmap.FieldMap
    ''' <summary>
    ''' TableMap must be assigned before InitDataEvents_Internal runs, because that method calls
    ''' ContainsKey on it and enumerates every entry to choose tables for the config-group,
    ''' config-hash and logger handlers.
    ''' </summary>
    Public Property TableMap() As mdFieldmap.TableMap
    ''' <summary>
    ''' Created when the module initializes. Its DBProps member is read by ConfigReadOnly, TempPath,
    ''' SetCurrentDate, GetMasterKey, CreateDummyRowIdentifier and the handler registration, and
    ''' TempPath is the only one of these that checks whether DBProps is Nothing.
    ''' </summary>
    Public Property Settings() As New clSettings
    Private moIconStore As clIconStore = Nothing
    ''' <summary>
    ''' The icon store is created on the first read and the same instance is returned afterwards.
    ''' </summary>
    Public ReadOnly Property IconStore() As clIconStore
        Get
            If moIconStore Is Nothing Then
                moIconStore = New clIconStore
            End If
            Return moIconStore
        End Get
    End Property
    Public Property LookupList() As clLookupList

    Public Property MimevelLiveClient() As clMimevelLiveClient

    Public Property Software() As mdFieldmap.enSoftware
    Public Property ExeName() As String
    Public Property ExecutableName() As String
    Public Property SoftwareIcon() As System.Drawing.Icon
    Public Property SoftwareName() As String
    Public Property SoftwareVersion() As String
    Public Property SoftwareCoreVersion() As String
    Public Property StartupProgress() As clProgressCallback
    Public Property VersionSettingName() As String

    ''' <summary>
    ''' Milliseconds since midnight at module initialization, so the value runs from 0 to
    ''' 86,400,000; a start at 13:00:00 gives 46,800,000. StartTime is captured by a separate Now
    ''' call and keeps the full date and time.
    ''' </summary>
    Public Property StartTimestamp As Double = Now.TimeOfDay.TotalMilliseconds
    Public Property StartTime As Date = Now

    Public Property Connections() As Integer = 0

    Public Property StartUpInfo() As New clStartUpInformation
    Public Property CommandLine() As clCommandLineArgs

    ''' <summary>
    ''' Starts unsignaled and is signaled by the DefaultSessionInfo setter the first time a non-null
    ''' session is assigned. Assigning Nothing later leaves it signaled, so
    ''' WaitForDefaultSessionInfoInitialized does not block again.
    ''' </summary>
    Private moDefaultSessionInfoInitialized As New Threading.ManualResetEvent(False)
    Private moDefaultSessionInfo As clSessionInfo
    ''' <summary>
    ''' SessionInfo returns this value, and every session-scoped accessor in the module (User,
    ''' RightsManager, CurrentDate and the rest) reads through SessionInfo, so assigning it switches
    ''' the session for all of them at once.
    ''' </summary>
    Public Property DefaultSessionInfo() As clSessionInfo
        Get
            Return moDefaultSessionInfo
        End Get
        Set(value As clSessionInfo)
            moDefaultSessionInfo = value
            If value IsNot Nothing Then
                moDefaultSessionInfoInitialized.Set()
            End If
        End Set
    End Property
    Public UserInformation As clUserInformation

    ''' <summary>
    ''' GetEntryAssembly can return Nothing when the process did not start from a managed entry
    ''' point. The null-conditional then yields Nothing, and Path.GetDirectoryName(Nothing) leaves
    ''' AppDir as Nothing too.
    ''' </summary>
    Public ReadOnly ExePath As String = Reflection.Assembly.GetEntryAssembly()?.Location
    Public ReadOnly AppDir As String = System.IO.Path.GetDirectoryName(ExePath)

    Public Property DataChangeEventMgr() As clDataChangeEventMgr

    Public Const vbTabChar As Char = vbTab

    Public Property InteractiveMode As Boolean = True
    ''' <summary>
    ''' Indicates, whether the software was started by a windows service or with user GUI
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ConsoleOnly As Boolean = False
    ''' <summary>
    ''' Custom global variables (e.g. Connections or Options)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Globals As New clGlobalObjects
    ''' <summary>
    ''' Must be set before the one-argument DataEngineFactory, SqlParam, GetSPID or
    ''' IsTimeoutException is used, because each of them calls into it without a null check.
    ''' </summary>
    Public Property DBLayer As clDBLayer
    Friend Property MainForm As IMainForm
    Public Property ScriptManager As New clScriptManager

    Friend Property PhoneNumberUtil As PhoneNumbers.PhoneNumberUtil
    ''' <summary>
    ''' InvokeInMainThread compares this context with the current one to decide whether to run an
    ''' action inline, and throws when this context was never assigned.
    ''' </summary>
    Friend Property gmSynchronizationContext As Threading.SynchronizationContext
    Public Property XmlEncodeDatabaseFields() As Boolean = False

    Public Property MainThreadSyncContext As Form
#End Region

#Region "Public Read-Only Variables"

    ''' <summary>
    ''' Fixed German and US English cultures that do not depend on the thread's current culture.
    ''' GetCultureInfo returns cached read-only instances, so the NumberFormatInfo objects taken
    ''' from them cannot be modified.
    ''' </summary>
    Public ReadOnly LocaleGerman As CultureInfo = CultureInfo.GetCultureInfo("de-de")
    Public ReadOnly NumberFormatGerman As NumberFormatInfo = LocaleGerman.NumberFormat

    Public ReadOnly LocaleEnglish As CultureInfo = CultureInfo.GetCultureInfo("en-us")
    Public ReadOnly NumberFormatEnglish As NumberFormatInfo = LocaleEnglish.NumberFormat

#End Region

    ''' <summary>
    ''' Maps an API name to the Type used for it. InitAPISpoolerClients and AddAPISpoolerClients
    ''' fill it, and APIClients hands it out, adding the defaults on the first read that finds it
    ''' empty.
    ''' </summary>
    Private mColAPIClients As New Dictionary(Of String, System.Type)

    ''' <summary>
    ''' CreateDummyRowIdentifier stores the owner values it finds for product-owned and
    ''' mandator-owned tables here. Once a value is non-null it is reused for the rest of the
    ''' process; while it is still Nothing, the next call queries the sync lists again.
    ''' </summary>
    Private gmAnyProduct As String = Nothing
    Private gmAnyMandator As String = Nothing

#Region "Public Read-Only Properties"

    ''' <summary>
    ''' True only when the configuration flag is set and the environment is PRODUCTION; the same
    ''' flag in any other environment leaves the configuration writable.
    ''' </summary>
    Public ReadOnly Property ConfigReadOnly() As Boolean
        Get
            Return Settings.DBProps.ConfigIsReadOnlyInProduction.Value AndAlso Settings.DBProps.Environment = mdPublicEnums.enEnvironmentType.PRODUCTION
        End Get
    End Property

    Public ReadOnly Property TempPath() As String
        Get
            ' Static computes the path once, on first access, and keeps it for the process
            ' lifetime. Later changes to TemporaryFilesPath are therefore not seen, and a first
            ' call made while DBProps is Nothing fixes the plain TEMP variable for good. Otherwise
            ' %TEMP% inside the setting is expanded and a separator is appended before FixPath:
            ' with TEMP set to C:\Tmp, the setting %TEMP%\work becomes C:\Tmp\work\ before
            ' FixPath. No separator is appended in the Nothing branch.
            Static sDir As String = If(Settings.DBProps Is Nothing, System.Environment.GetEnvironmentVariable("TEMP"),
                                                        FixPath(Settings.DBProps.TemporaryFilesPath.Value.Replace("%TEMP%", System.Environment.GetEnvironmentVariable("TEMP")) & System.IO.Path.DirectorySeparatorChar))
            Return sDir
        End Get
    End Property

    Public ReadOnly Property SoftwareIconName As String
        Get
            ' Maps the running product to an icon resource name; every enSoftware value not listed
            ' gets the generic form icon.
            Select Case Software
                Case mdFieldmap.enSoftware.enIxbeRen
                    Return "eAgentur"
                Case mdFieldmap.enSoftware.enDalmeRia
                    Return "dalmeRia"
                Case Else
                    Return "form_default_icon"
            End Select
        End Get
    End Property

    Public ReadOnly Property RunningInContainer As Boolean
        Get
            ' .NET container images set DOTNET_RUNNING_IN_CONTAINER to true. MakeText turns an
            ' unset variable into text before it is compared with "true" through EqualsCI.
            Return MakeText(System.Environment.GetEnvironmentVariable("DOTNET_RUNNING_IN_CONTAINER")).EqualsCI("true")
        End Get
    End Property

    Public ReadOnly Property DeveloperExportDefaultConfig As Boolean
        Get
            ' True only on a developer domain, and only while the
            ' DISABLE_DEVELOPER_EXPORT_DEFAULT_CONFIG debug flag is off; False is passed as that
            ' flag's default.
            Return mdTools.DevDomain AndAlso Not mdTools.IsDebugFlagTrue("DISABLE_DEVELOPER_EXPORT_DEFAULT_CONFIG", False)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' TermType is set before SetByDate, and the shift is applied after it, so ShiftStartupCalcTerm
    ''' moves the term derived from vData. oLabel goes through CType, so any value other than a
    ''' clAction or Nothing raises InvalidCastException. Without a session, each read of
    ''' CurrentCalcTerm returns a new clCalcTerms, so these four steps act on separate objects that
    ''' are then discarded.
    ''' </summary>
    Public Sub SetCurrentDate(ByVal vData As Date, oLabel As Object)
        CurrentCalcTerm.AttachedIntent = CType(oLabel, clAction)
        CurrentCalcTerm.TermType = CType(Settings.DBProps.CalcTerm.Value, clCalcTerms.enCalcTermTypes)
        CurrentCalcTerm.SetByDate(vData)
        CurrentCalcTerm.ShiftTerm(Settings.DBProps.ShiftStartupCalcTerm.Value)
    End Sub

    Public Sub SetCurrentCalcTerm(ByVal vData As String)
        ' Passes True as the second argument to SetByTerm. As with SetCurrentDate, nothing is kept
        ' when no session exists.
        CurrentCalcTerm.SetByTerm(vData, True)
    End Sub


    Public Function GetMainForm() As clFormWrapper
        ' MainForm is typed as IMainForm. Only an implementation that is a Form is wrapped,
        ' through clFormWrapper's widening conversion from Control; any other implementation, or
        ' Nothing, yields Nothing.
        If TypeOf MainForm Is Form Then
            Return TryCast(CType(MainForm, Form), Control)
        End If
        Return Nothing
    End Function

    Public Function GetArchiveSendForm() As frmArchiveSendForm
        ' Static holds a single form created on the first call; every later caller gets that same
        ' instance, in whatever state an earlier caller left it.
        Static frmT As New frmArchiveSendForm
        Return frmT
    End Function

    Public Function GetMasterKey() As String
        Return Settings.DBProps.MasterKey.Value
    End Function

    Public Function DataEngineFactory(ByVal strCreator As String) As clDataEngine
        ' Takes the DSN from DBLayer, so DBLayer must be set before this overload is called.
        Return DataEngineFactory(strCreator, DBLayer.GetDSN())
    End Function
    Public Function DataEngineFactory(ByVal strCreator As String, ByVal strDSN As String) As clDataEngine
        Dim oDataEngine As New clDataEngine
        ' A failure while opening the connection is shown to the user and not rethrown. The caller
        ' still receives a clDataEngine, but its DBInfo and connection were not set up.
        Try
            Dim oConnection As New clExecLayer(strDSN, strCreator, 30)
            oDataEngine.DBInfo.SetWithConnection(oConnection.Connection)
            oDataEngine.InitConn(oConnection)

        Catch ex As Exception
            ShowError(ex)
        End Try
        ' EnableChangeObserver is set only when DataChangeEventMgr already exists, so engines
        ' created before InitDataEvents_Internal do not observe changes.
        oDataEngine.EnableChangeObserver = DataChangeEventMgr IsNot Nothing
        Return oDataEngine
    End Function

    ''' <summary>
    ''' Each RegisterMessage2 call below pairs a table ID with an OR-combined mask of
    ''' enChangeEventMessageType flags, a handler object and usually a priority. A single handler
    ''' instance is often registered on several tables, or on one table with several masks.
    ''' </summary>
    Public Sub InitDataEvents_Internal(Datablock As clDataBlock)

        ' Every call replaces the manager with a new one and registers everything again, so
        ' registrations made on a previous manager do not carry over. Errors from Init are shown
        ' but do not stop the registration that follows.
        DataChangeEventMgr = New clDataChangeEventMgr

        Try
            DataChangeEventMgr.Init(Datablock)
        Catch ex As Exception
            ShowError(ex)
        End Try

        ' Compliance handlers need the case-management license and are never registered for
        ' dalmeRia. The frontdesk set additionally requires enMimevelLive.
        If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) AndAlso Software <> mdFieldmap.enSoftware.enDalmeRia Then
            Dim oComplianceCheck As New clDataChangeEvent_Compliance()

            ' The backoffice mask starts as Before, Update and Delete. AddNew is added only when
            ' IgnoreFirstChangesAfterCreationInHours is 0; with a value of 24, for example, AddNew
            ' stays out of the mask.
            Dim eComplianceFlags As clDataChangeEventMgr.enChangeEventMessageType = clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete
            If oComplianceCheck.BackofficeComplianceFieldConfiguration.IgnoreFirstChangesAfterCreationInHours = 0 Then
                eComplianceFlags = eComplianceFlags Or clDataChangeEventMgr.enChangeEventMessageType.AddNew
            End If

            ' One registration per table returned by MonitoredTables, all sharing the same handler
            ' instance and mask.
            For Each strTable In oComplianceCheck.BackofficeComplianceFieldConfiguration.MonitoredTables()
                DataChangeEventMgr.RegisterMessage2(strTable, eComplianceFlags, oComplianceCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Compliance)
            Next

            If Software = mdFieldmap.enSoftware.enMimevelLive Then
                ' The frontdesk mask is rebuilt from scratch instead of reusing the backoffice
                ' one, because the frontdesk setting for IgnoreFirstChangesAfterCreationInHours
                ' decides separately whether AddNew belongs in it. A table monitored by both
                ' configurations is registered twice, under the Compliance and ComplianceFrontdesk
                ' priorities.
                eComplianceFlags = clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete
                If oComplianceCheck.FrontdeskComplianceFieldConfiguration.IgnoreFirstChangesAfterCreationInHours = 0 Then
                    eComplianceFlags = eComplianceFlags Or clDataChangeEventMgr.enChangeEventMessageType.AddNew
                End If
                For Each strTable In oComplianceCheck.FrontdeskComplianceFieldConfiguration.MonitoredTables()
                    DataChangeEventMgr.RegisterMessage2(strTable, eComplianceFlags, oComplianceCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ComplianceFrontdesk)
                Next
            End If
        End If

        Dim oAddress = New clDataChangeEvent_Address
        ' Registered on B0 in every case. B0 also receives the newsletter handler, the
        ' change-report handler and, when available, the result-file deletion handler below, each
        ' with its own mask.
        DataChangeEventMgr.RegisterMessage2("B0", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oAddress, clDataChangeEventMgr.enChangeEventHandlerPriority.AddressUpdate)

        ' GOBS
        If Settings.DBProps.GOBSModus.Value Then
            Dim oGOBSCheck = New clDataChangeEvent_GOBS_Security
            ' The same security handler instance watches both tables with the full Before, After,
            ' Update, AddNew and Delete mask; only the priority differs between the two.
            DataChangeEventMgr.RegisterMessage2("60", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oGOBSCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.BTRGOBS)
            DataChangeEventMgr.RegisterMessage2("61", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oGOBSCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.BTRGOBSUnits)
        End If

        ' Fonds
        Dim oFondsCheck = New clDataChangeEvent_FondsTransaction()
        ' Registered regardless of settings. Table 60 therefore always carries this handler
        ' alongside the BetNr sanity and transfer handlers, plus the security handler in GOBS
        ' mode.
        DataChangeEventMgr.RegisterMessage2("60", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oFondsCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.FondsTransaction)

        ' MLM
        If Settings.DBProps.MLMModus.Value Then
            Dim oMLMCheck As New clDataChangeEvent_MLM
            ' Registered only when MLMModus is set.
            DataChangeEventMgr.RegisterMessage2("50", clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oMLMCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.MLM)
        End If

        'z.B. für GW
        Dim oGenesisCheck = New clDataChangeEvent_GenesisWorld
        ' Table 20 gets several handlers with different masks. This one takes After with Update.
        ' The sanity handler takes Before with Update or AddNew, and After with Delete. The
        ' transfer handler takes After with Update, and the sales-quota handler takes After with
        ' every operation.
        DataChangeEventMgr.RegisterMessage2("20", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oGenesisCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.GenesisWorld)
        Dim oDataCheckT20 = New clDataChangeEvent_DataSanityT20
        ' The sanity handler is registered twice so that the Before phase is paired with Update
        ' and AddNew, while the After phase is paired with Delete. A single combined mask would
        ' carry all four flags together.
        DataChangeEventMgr.RegisterMessage2("20", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataCheckT20, clDataChangeEventMgr.enChangeEventHandlerPriority.Datasanity)
        DataChangeEventMgr.RegisterMessage2("20", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oDataCheckT20, clDataChangeEventMgr.enChangeEventHandlerPriority.Datasanity)

        Dim oDataCheck40 = New clDataChangeEvent_DataSanity_BetNr_Field
        ' One BetNr-field sanity handler is shared by tables 60, 65 and 68, each registered only
        ' for Before with AddNew, so updates to existing rows do not reach it through these
        ' registrations.
        DataChangeEventMgr.RegisterMessage2("60", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataCheck40, clDataChangeEventMgr.enChangeEventHandlerPriority.Datasanity)
        DataChangeEventMgr.RegisterMessage2("65", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataCheck40, clDataChangeEventMgr.enChangeEventHandlerPriority.Datasanity)
        DataChangeEventMgr.RegisterMessage2("68", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataCheck40, clDataChangeEventMgr.enChangeEventHandlerPriority.Datasanity)

        ' Uebertragen
        Dim oUebertragen = New clDataChangeEvent_Uebertragung
        ' The transfer registrations are split into one call per operation, each paired with
        ' After. G0, 8A and 30 cover AddNew, Update and Delete; table 60 covers only AddNew and
        ' Delete; table 20 covers only Update.
        DataChangeEventMgr.RegisterMessage2("20", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("G0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("G0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("G0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("60", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("60", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("8A", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("8A", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("8A", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("30", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("30", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)
        DataChangeEventMgr.RegisterMessage2("30", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oUebertragen, clDataChangeEventMgr.enChangeEventHandlerPriority.TransferAddress)

        Dim oDataCheckT50 = New xtbl.clDataChangeEvent_DataSanityT50
        ' Table 50 gets this check only for Before with AddNew. It also receives the address-ID
        ' handler for Before with Update when that debug flag is on, and the MLM handler in MLM
        ' mode.
        DataChangeEventMgr.RegisterMessage2("50", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataCheckT50, clDataChangeEventMgr.enChangeEventHandlerPriority.Datasanity)

        ' Konsistenzen T21,T23,T2A und TH0
        Dim oDataAddressFieldCheck = New clDataChangeEvent_DataSanity_AddressFields_T21_T23_T2A_TH0
        ' One shared handler for the four tables named in the heading, each with Before plus
        ' Update and AddNew. Tables 21, 23 and 2A also get the accounting-mandator owner check
        ' further down.
        DataChangeEventMgr.RegisterMessage2("21", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataAddressFieldCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressFields)
        DataChangeEventMgr.RegisterMessage2("23", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataAddressFieldCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressFields)
        DataChangeEventMgr.RegisterMessage2("2A", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataAddressFieldCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressFields)
        DataChangeEventMgr.RegisterMessage2("H0", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oDataAddressFieldCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressFields)

        ' True is passed as the default, so these address-ID registrations happen unless the
        ' PREVENT_ADDRESSID_CHANGE flag is explicitly switched off.
        If mdTools.IsDebugFlagTrue("PREVENT_ADDRESSID_CHANGE", True) Then
            Dim oDataAddressIDCheck = New clDataChangeEvent_DataSanity_AdressID_Field
            DataChangeEventMgr.RegisterMessage2("10", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oDataAddressIDCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressIDRules)
            DataChangeEventMgr.RegisterMessage2("50", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oDataAddressIDCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressIDRules)
            DataChangeEventMgr.RegisterMessage2("13", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oDataAddressIDCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.DatasanityAddressIDRules)
        End If

        ' File (Archiv)
        Dim oFileCheck = New clDataChangeEvent_File
        ' Before with AddNew and Update on 7Q. When UseCentralEvents is set, 7Q also receives the
        ' archive-metadata handler for the After phase.
        DataChangeEventMgr.RegisterMessage2("7Q", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oFileCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ArchiveFiles)

        ' Event (Wiedervorlage)
        Dim oEventCheck = New clDataChangeEvent_Event
        DataChangeEventMgr.RegisterMessage2("7K", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oEventCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Events)
        ' 7K is always registered. The other event tables are registered only when TableMap
        ' defines them, and the same handler instance and mask are used for each.
        If TableMap.ContainsKey("72") Then   ' Vorkalkulation
            DataChangeEventMgr.RegisterMessage2("72", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oEventCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Events)
        End If
        If TableMap.ContainsKey("70") Then   ' Schadenfall
            DataChangeEventMgr.RegisterMessage2("70", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oEventCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Events)
        End If
        If TableMap.ContainsKey("71") Then   ' Deckungsprüfung
            DataChangeEventMgr.RegisterMessage2("71", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oEventCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Events)
        End If
        If TableMap.ContainsKey("7A") Then   ' Evaluierung
            DataChangeEventMgr.RegisterMessage2("7A", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oEventCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Events)
        End If

        ' Config-Gruppen-Check
        Dim oConfigGroupCheck = New clDataChangeEvent_ConfigGroup
        ' Scans every TableMap entry and registers the single config-group handler only for
        ' product-owned tables that have a config-group column.
        For Each oTable In TableMap()
            If oTable.Value.ContainsConfigGroupColumn() AndAlso oTable.Value.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                DataChangeEventMgr.RegisterMessage2(oTable.Key, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oConfigGroupCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ConfigFields)
            End If
        Next

        ' Tickler-Case-Check
        If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) Then
            Dim oCaseCheck = New clDataChangeEvent_Case
            DataChangeEventMgr.RegisterMessage2("7R", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oCaseCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.CaseGrid)
            ' Linkloeschung aufgrund von Case Aenderung
            Dim oLinkCheck = New clDataChangeEvent_Link
            DataChangeEventMgr.RegisterMessage2("C4", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oLinkCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Link)
        End If

        ' Newsletter-Check
        Dim oNewsletterCheck = New clDataChangeEvent_Newsletter(Datablock)
        ' Apart from the start-process handler, this is the only handler here whose constructor
        ' receives the Datablock passed to this method.
        DataChangeEventMgr.RegisterMessage2("B0", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.Update, oNewsletterCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Newsletter)

        ' Report-Sicherheitsabfrage
        Dim oReportCheck = New clDataChangeEvent_Report
        DataChangeEventMgr.RegisterMessage2("90", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oReportCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ChangeReport)

        ' Settings deleted (in case of an re-import in the system base of the settings mandant)
        Dim oSettingsCheck = New clDataChangeEvent_Setting
        DataChangeEventMgr.RegisterMessage2("93", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oSettingsCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Settings)
        ' Registered without a priority argument. The same holds for the fonds-value, result-file
        ' deletion, time-series, measurement, damage, inbox and change-report handlers further
        ' down.
        DataChangeEventMgr.RegisterMessage2("91", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, New clDataChangeEvent_CustomForm)

        ' Reset Calc results
        DataChangeEventMgr.RegisterMessage2("6I", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, New clDataChangeEvent_CalcParameter, clDataChangeEventMgr.enChangeEventHandlerPriority.Payment)
        DataChangeEventMgr.RegisterMessage2("6R", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, New clDataChangeEvent_PaymentPlan, clDataChangeEventMgr.enChangeEventHandlerPriority.Payment)
        DataChangeEventMgr.RegisterMessage2("6J", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, New clDataChangeEvent_Payment, clDataChangeEventMgr.enChangeEventHandlerPriority.Payment)

        ' Update SalesQuota
        Dim oSalesQuota = New clDataChangeEvent_SalesQuota
        DataChangeEventMgr.RegisterMessage2("20", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oSalesQuota, clDataChangeEventMgr.enChangeEventHandlerPriority.SalesQuota)
        ' The same sales-quota handler reacts after any change to table 20, but on table 39 only
        ' before updates.
        DataChangeEventMgr.RegisterMessage2("39", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update, oSalesQuota, clDataChangeEventMgr.enChangeEventHandlerPriority.SalesQuota)

        ' Change notifier for property values
        Dim oPropertyValueChangeEvent = New clDataChangeEvent_PropertyValue
        DataChangeEventMgr.RegisterMessage2("7P", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oPropertyValueChangeEvent, clDataChangeEventMgr.enChangeEventHandlerPriority.PropertyValue)

        ' Check if accounting mandator primary key is changed (prevent integrity breaking data change)
        Dim oCheckMandator = New clDataChangeEvent_CheckAccountingMandator
        ' The owner check runs in both phases for AddNew and Delete on 21, 23 and 2A; Update is
        ' not in the mask.
        DataChangeEventMgr.RegisterMessage2("21", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oCheckMandator, clDataChangeEventMgr.enChangeEventHandlerPriority.CheckOwner)
        DataChangeEventMgr.RegisterMessage2("23", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oCheckMandator, clDataChangeEventMgr.enChangeEventHandlerPriority.CheckOwner)
        DataChangeEventMgr.RegisterMessage2("2A", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oCheckMandator, clDataChangeEventMgr.enChangeEventHandlerPriority.CheckOwner)

        Dim oCheckAccountingMandator = New clDataChangeEvent_AccountingMandator
        ' Table 24 uses the DelayedAdd priority and reacts after updates and inserts.
        DataChangeEventMgr.RegisterMessage2("24", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, oCheckAccountingMandator, clDataChangeEventMgr.enChangeEventHandlerPriority.DelayedAdd)

        ' Process 
        Dim oProcessRuleCheck = New clDataChangeEvent_ProcessRule
        DataChangeEventMgr.RegisterMessage2("77", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oProcessRuleCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ProcessRules)
        DataChangeEventMgr.RegisterMessage2("A0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oProcessRuleCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ProcessRules)

        'Rights for Reporting
        Dim oReportRightsCheck = New clDataChangeEvent_Right
        If TableMap.ContainsKey("99") Then
            ' The rights handler is created in every case but registered only when TableMap
            ' defines table 99.
            DataChangeEventMgr.RegisterMessage2("99", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oReportRightsCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Rights)
        End If

        'Fex/Received_Email_Attachment Streams
        If Settings.DBProps.UseCentralEvents.Value Then
            ' These archive-metadata registrations reuse the Rights priority and exist only when
            ' UseCentralEvents is set.
            Dim oArchiveMetaDataChangedCheck As New clDataChangeEvent_ArchiveMetaData
            DataChangeEventMgr.RegisterMessage2("7L", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oArchiveMetaDataChangedCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Rights)
            DataChangeEventMgr.RegisterMessage2("7K", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oArchiveMetaDataChangedCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Rights)
            DataChangeEventMgr.RegisterMessage2("7Q", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oArchiveMetaDataChangedCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Rights)
        End If

        Dim oNotificationCheck = New clDataChangeEvent_Notification
        ' The tables come from the shared NotificationTables list, and all of them are registered
        ' with one handler instance and the same mask of After, AddNew and Update.
        For Each strTableID In clDataChangeEvent_Notification.NotificationTables
            DataChangeEventMgr.RegisterMessage2(strTableID, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oNotificationCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Notification)
        Next

        'Change Notifier
        Dim oChangeNotifyCheck = New clDataChangeEvent_ChangeNotifier
        DataChangeEventMgr.RegisterMessage2("7R", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oChangeNotifyCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ChangeMinder)

        ' Created once and registered in the loop below only for tables whose LogType is not
        ' enNone.
        Dim oLogCheck = New clDataChangeEvent_Logger

        Dim oConfigHashCheck = New clDataChangeEvent_ConfigHash
        ' Append puts the field-map table itself in front of the TableMap entries, so it is
        ' checked for config-hash and logger registrations like any other table. One table can
        ' receive both: the config-hash handler with CoreFlags, and the logger with Before plus
        ' AddNew, Update and Delete.
        For Each oTable In mdTools.Append(Of mdFieldmap.TableMap.Entry)({mdFieldmap.FieldmapTable()}, TableMap.Values)
            If oTable.ContainsConfigHashColumn Then
                DataChangeEventMgr.RegisterMessage2(oTable.TableID, clDataChangeEventMgr.enChangeEventMessageType.CoreFlags, oConfigHashCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.ConfigHash)
            End If
            If oTable.LogType <> mdFieldmap.enLogType.enNone Then
                DataChangeEventMgr.RegisterMessage2(oTable.TableID, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oLogCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.Logger)
            End If
        Next

        ' Startprocess
        Dim oStartProcessCheck = New clDataChangeEvent_StartProcess(Datablock)

        ' Actions come from the handler built on Datablock. Grouping by TableID and Message
        ' registers one entry per distinct pair, so three actions on table 20 with the same
        ' message add one registration, not three.
        For Each oGroupedAction In From p In oStartProcessCheck.Actions Group By p.TableID, p.Message Into g = Group
            DataChangeEventMgr.RegisterMessage2(oGroupedAction.TableID, oGroupedAction.Message, oStartProcessCheck, clDataChangeEventMgr.enChangeEventHandlerPriority.AutomaticToDo)
        Next

        Dim oAddressMusterEventCheck = New clDataChangeEvent_AddressmusterRegenerate
        ' Includes the Synchronizing flag, which only this handler and the lookup handler below
        ' use, and passes -1 as the priority.
        DataChangeEventMgr.RegisterMessage2("B1", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, oAddressMusterEventCheck, -1)

        Dim oLookupRegenerate = New clDataChangeEvent_LookupRegenerate
        For Each strTableID In {"73", "79"}
            ' Tables 73 and 79 share one lookup handler instance and the same mask.
            DataChangeEventMgr.RegisterMessage2(strTableID, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, oLookupRegenerate, -1)
        Next

        'ScriptManager Calculations
        Dim oScriptManagerCheck As New clDataChangeEvent_ScriptManagerCache
        For Each strT As String In clScriptManager.Tables
            ' Every table listed in clScriptManager.Tables gets the script-manager cache handler,
            ' with After for all three operations.
            DataChangeEventMgr.RegisterMessage2(strT, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oScriptManagerCheck, -1)
        Next

        'Registration for fonds value change
        If Not mdTools.IsDebugFlagTrue("DISABLE_54846", False) Then
            Dim oFondsValueCheck = New clDataChangeEvent_FondsValue()
            DataChangeEventMgr.RegisterMessage2("G0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, oFondsValueCheck)
        End If

        'Registration for deletion of worldcheck one result file
        If clMoneyLaundering.WorldCheckOneAvailable() Then
            Dim oWorldCheckOneAdressDeletion = New clDataChangeEvent_WorldCheckOneAdressDelete()
            DataChangeEventMgr.RegisterMessage2("B0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete, oWorldCheckOneAdressDeletion)
        End If

        ' Each time-series table gets its own new handler instance. I0 and I2 react after changes,
        ' while I3 reacts before inserts and updates.
        DataChangeEventMgr.RegisterMessage2("I0", clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, New clDataChangeEvent_Timeseries)
        DataChangeEventMgr.RegisterMessage2("I2", clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, New clDataChangeEvent_TimeseriesItem)
        DataChangeEventMgr.RegisterMessage2("I3", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update, New clDataChangeEvent_TimeseriesData)

        DataChangeEventMgr.RegisterMessage2("S0", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, New clDataChangeEvent_Measurements)
        DataChangeEventMgr.RegisterMessage2("S1", clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, New clDataChangeEvent_Damages)

        DataChangeEventMgr.RegisterMessage2("7J", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew, New clDataChangeEvent_Inbox)

        Dim oChangeReport = New clDataChangeEvent_ChangeReport
        ' One change-report handler instance covers After with Update on both 21 and B0.
        DataChangeEventMgr.RegisterMessage2("21", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oChangeReport)
        DataChangeEventMgr.RegisterMessage2("B0", clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update, oChangeReport)

    End Sub

    ''' <summary>
    ''' Builds a row identifier with no key, only an owner that is chosen by the table's owner type,
    ''' so no specific row is addressed.
    ''' </summary>
    Public Function CreateDummyRowIdentifier(oDataBlock As clDataBlock, oTable As mdFieldmap.TableMap.Entry) As clRowIdentifier
        Dim strOwner As String
        ' enOwnerVertrieb takes the UID from Settings.DBProps, and enOwnerMandant takes
        ' Settings.UID. Every owner type not listed asks the table for its DefaultOwner.
        Select Case oTable.OwnerType
            Case mdFieldmap.enOwnerType.enOwnerVertrieb
                strOwner = Settings.DBProps.UID.Value
            Case mdFieldmap.enOwnerType.enOwnerProdukt
                ' The owner is the first entry of the data engine's sync include list or, if that
                ' list is empty, the first entry of the exclude list: with an empty include list
                ' and an exclude list of P1 and P2, the owner is P1. The value is cached in the
                ' module. When both lists are empty the owner is Nothing, and the lists are
                ' queried again on the next call; the mandator branch below works the same way.
                If gmAnyProduct Is Nothing Then
                    Dim oIncludeExcludeLists = oDataBlock.GetDataEngine().GetSyncProductsList()
                    If oIncludeExcludeLists.moIncludeList.Count > 0 Then
                        gmAnyProduct = oIncludeExcludeLists.moIncludeList(0)
                    ElseIf oIncludeExcludeLists.moExcludeList.Count > 0 Then
                        gmAnyProduct = oIncludeExcludeLists.moExcludeList(0)
                    End If
                End If
                strOwner = gmAnyProduct
            Case mdFieldmap.enOwnerType.enOwnerMandator
                If gmAnyMandator Is Nothing Then
                    Dim oIncludeExcludeLists = oDataBlock.GetDataEngine().GetSyncMandatorsList()
                    If oIncludeExcludeLists.moIncludeList.Count > 0 Then
                        gmAnyMandator = oIncludeExcludeLists.moIncludeList(0)
                    ElseIf oIncludeExcludeLists.moExcludeList.Count > 0 Then
                        gmAnyMandator = oIncludeExcludeLists.moExcludeList(0)
                    End If
                End If
                strOwner = gmAnyMandator
            Case mdFieldmap.enOwnerType.enOwnerMandant
                strOwner = Settings.UID
            Case Else
                strOwner = oTable.DefaultOwner()
        End Select
        Return New clRowIdentifier(Nothing, strOwner, oTable)
    End Function

    ''' <summary>
    ''' Decides whether a file can be moved by comparing the two-character prefix from Left(2), such
    ''' as C: against D:, and for UNC paths the server and share names as well. Paths with different
    ''' prefixes return False, and any two non-UNC paths with the same prefix return True.
    ''' </summary>
    Public Function CanMoveFile(ByVal filename1 As String, ByVal filename2 As String) As Boolean
        If filename1.Left(2) <> filename2.Left(2) Then
            Return (False)
        End If

        If filename1.StartsWith("\\") Then
            ' Eine Netzwerk-Verschiebung innerhalb einer Freigabe ist in .Net nicht ohne weiteres erlaubt.

            Dim rgxPath As New System.Text.RegularExpressions.Regex("\\\\(.*?)\\(.*?)\\.*")

            ' Group 1 captures the server and group 2 the share, each lazily up to the next
            ' backslash, and both are compared ignoring case. \\srv\data\a.txt and
            ' \\SRV\Data\x\b.txt give True, while \\srv\other\b.txt against the first gives False.
            Dim m1 = rgxPath.Match(filename1)
            Dim m2 = rgxPath.Match(filename2)

            Return m1.Groups(1).Value.Equals(m2.Groups(1).Value, System.StringComparison.CurrentCultureIgnoreCase) _
                    AndAlso m1.Groups(2).Value.Equals(m2.Groups(2).Value, System.StringComparison.CurrentCultureIgnoreCase)

        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Swallows every exception from fn and returns Nothing, which becomes the default for a value
    ''' type. SafeCall(Function() CInt("x")) therefore returns 0, which cannot be told apart from a
    ''' real 0.
    ''' </summary>
    Public Function SafeCall(Of T)(fn As Func(Of T)) As T
        Try
            Return fn()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function MakeValidFileName(ByVal strFileName As String, Optional ByVal cReplacementChar As Char = "_"c) As String
        ' Builds a regex character class from Path.GetInvalidPathChars plus the colon and replaces
        ' each match with cReplacementChar. That set never contains the directory separators, so
        ' slashes and backslashes survive and the result can still describe a path.
        Return Regex.Replace(strFileName, "[" & New String(System.IO.Path.GetInvalidPathChars()) & ":]", cReplacementChar.ToString)
    End Function
    Public Function MakeValidArchiveFileName(ByVal strFileName As String, Optional ByVal cReplacementChar As Char = "_"c) As String
        ' Keeps only ASCII letters, digits and underscore. Everything else, including spaces, dots
        ' and accented letters, becomes cReplacementChar, so "Brief 1.pdf" turns into
        ' "Brief_1_pdf" and the extension dot is lost.
        Return Regex.Replace(strFileName, "[^ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789_]", cReplacementChar.ToString)
    End Function

    Public Sub InitAPISpoolerClients()
        ' Uses Dictionary.Add, which throws if OpenData is already present; APIClients calls this
        ' only while the dictionary is empty.
        mColAPIClients.Add("OpenData", GetType(clOpenDataAPI))
    End Sub
    Public Sub AddAPISpoolerClients(strAPIName As String, oType As System.Type)
        ' A name that is already registered is ignored without an error, so the first type
        ' registered under a name is the one that is kept.
        If Not mColAPIClients.ContainsKey(strAPIName) Then
            mColAPIClients.Add(strAPIName, oType)
        End If
    End Sub

#Region "clDictionary"

    ''' <summary>
    ''' Dictionary subclass that adds predicate-based removal by delegating to
    ''' DictionaryUtils.RemoveAll.
    ''' </summary>
    Public Class MimevelDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)

        Public Sub RemoveAll(condition As Predicate(Of KeyValuePair(Of TKey, TValue)))
            DictionaryUtils.RemoveAll(Of TKey, TValue)(Me, condition)
        End Sub

    End Class

    Public Class DictionaryUtils

        ''' <summary>
        ''' Removes all elements from list where condition matches.
        ''' </summary>
        ''' <param name="list">The list.</param>
        ''' <param name="condition">The condition.</param>
        Public Shared Sub RemoveAll(Of TKey, TValue)(list As Dictionary(Of TKey, TValue), condition As Predicate(Of KeyValuePair(Of TKey, TValue)))
            ' Matching keys are collected first and removed in a second pass. The key list is
            ' created only on the first match, so a predicate that matches nothing allocates
            ' nothing and leaves the dictionary untouched.
            Dim listToRemove As List(Of TKey) = Nothing
            For Each kvp In list
                If condition(kvp) Then
                    If listToRemove Is Nothing Then
                        listToRemove = New List(Of TKey)
                    End If
                    listToRemove.Add(kvp.Key)
                End If
            Next

            'foreach not working, because not possible to remove while the list is under foreach control!!!
            If listToRemove IsNot Nothing Then
                For Each key In listToRemove
                    list.Remove(key)
                Next
            End If
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Translates an XText expression into the VB expression text that a script line evaluates.
    ''' </summary>
    Public Function ParseXText(ByVal strXText As String) As String
        Dim oParser As New clXText.Parser(New clXText.Scanner())
        ' Parse errors are joined with commas into one exception message built through _TF. On
        ' success, only the first root node is turned into the expression text that is returned.
        Dim oTree As clXText.ParseTree = oParser.Parse(strXText)
        If oTree.Errors.Count > 0 Then
            Throw New mimevel.common.Exceptions.MimevelException(_TF("Fehler im XText {0}: {1}", strXText, String.Join(", ", oTree.Errors.Select(Function(oError) oError.Message))))
        End If
        Return oParser.ProcessNodes(oTree.Nodes(0))
    End Function

    Public Function ExecuteXText(ByVal oDataBlock As clDataBlock, ByVal strInput As String, ByVal ParamArray args() As Object) As String
        ' Empty or Nothing input returns an empty string before any parsing.
        If String.IsNullOrEmpty(strInput) Then Return ("")
        Dim strVBAString = ParseXText(strInput)

        Dim fnCallback As mdBaseScripts.BaseScript.FetchDataDelegate = Nothing
        Dim nArgsCount = If(args IsNot Nothing AndAlso args IsNot Nothing, args.Length, 0)
        ' args(0) can supply the field lookup in three forms. A clRowData is read through
        ' FieldData(...).ValueStringNullable, a FetchDataDelegate is used as it is, and any other
        ' delegate whose Invoke takes exactly one String is called through DynamicInvoke. When one
        ' of these matches, nArgsCount drops by one; a delegate with any other signature stays a
        ' plain argument.
        If nArgsCount >= 1 Then
            If TypeOf args(0) Is clRowData Then
                fnCallback = Function(strFieldId As String) DirectCast(args(0), clRowData).FieldData(strFieldId).ValueStringNullable
                nArgsCount -= 1
            ElseIf TypeOf args(0) Is mdBaseScripts.BaseScript.FetchDataDelegate Then
                fnCallback = DirectCast(args(0), mdBaseScripts.BaseScript.FetchDataDelegate)
                nArgsCount -= 1
            ElseIf TypeOf args(0) Is [Delegate] Then
                Dim d = DirectCast(args(0), [Delegate])
                Dim args2 = d.GetType.GetMethod("Invoke", BindingFlags.Instance Or BindingFlags.Public).GetParameters
                If args2.Length = 1 AndAlso args2(0).ParameterType Is GetType(String) Then
                    fnCallback = Function(strFieldId As String) d.DynamicInvoke(strFieldId)
                    nArgsCount -= 1
                End If
            End If
        End If
        ' When args(0) provides no usable callback, field values come from the data block's
        ' GetFieldDataDelegate.
        If fnCallback Is Nothing Then
            fnCallback = New mdBaseScripts.BaseScript.FetchDataDelegate(AddressOf oDataBlock.GetFieldDataDelegate)
        End If

        ' A new script host is created for every call, with mdGlobals.XT as its name argument.
        Dim oSc As New clVBA(oDataBlock, "mdGlobals.XT")
        ' With no remaining positional arguments the callback is passed straight through.
        ' Otherwise, a field name of at most two characters whose MakeInt value Between accepts
        ' for the range 0 to args' upper bound is answered from args by that index. Indexing
        ' counts from args(0) even when that element was taken as the callback, so with a row in
        ' args(0), index 1 maps to the first plain argument. All other field names go to
        ' fnCallback, and the result is converted to text, trimmed and passed through
        ' ReplaceEscapes.
        If nArgsCount = 0 Then
            Return ReplaceEscapes(Trim(MakeText(oSc.ExecuteLine(strVBAString, , fnCallback))))
        Else
            Return ReplaceEscapes(Trim(MakeText(oSc.ExecuteLine(strVBAString, , Function([field] As String)
                                                                                    If [field].Length <= 2 AndAlso Between(MakeInt([field]), 0, args.GetUpperBound(0)) Then
                                                                                        Return args(MakeInt([field]))
                                                                                    Else
                                                                                        Return fnCallback([field])
                                                                                    End If
                                                                                End Function))))
        End If
    End Function

    ''' <summary>
    ''' Formats the same Date.Now value with the sortable pattern followed by four fractional-second
    ''' digits, then removes the colons, giving text shaped like yyyy-MM-ddTHHmmssffff. Two calls
    ''' within the same ten-thousandth of a second return identical strings.
    ''' </summary>
    Public Function GetUniqueTimestampString() As String
        Return String.Format("{0:s}{0:ffff}", Date.Now).Replace(":", "")
    End Function

    ''' <summary>
    ''' UI language code that _T uses for every lookup; it stays de-DE unless InitLocalizations
    ''' picks another.
    ''' </summary>
    Private gmUiLanguage As String = "de-DE"
    ''' <summary>
    ''' Stays Nothing until the licensed path of InitLocalizations loads the distinct languages from
    ''' the internationalisation table.
    ''' </summary>
    Private gmAvailableLanguages As List(Of String) = Nothing

    Public Sub InitLocalizations(oDataEngine As clDataEngine)
        ' Any exception, including one from the license query, is logged and swallowed. In that
        ' case gmUiLanguage keeps its previous value, the error-message language is not set and
        ' the cache is not loaded.
        Try
            ' The stored license value must equal one fixed string. A missing row or any other
            ' value keeps the UI in German, without looking at switches, user settings or
            ' available languages.
            Dim gmLicenseValid = (MakeText(oDataEngine.ExecLayer.ExecuteScalarThrowingErrors("select PM_Value from Config_PM_Parameters  WHERE PM_Key = 'UILocalizationLicenseKeys'")) = "<LOCALIZATION_LICENSE_KEY>")

            If Not gmLicenseValid Then
                gmUiLanguage = "de-DE"

            Else

                ' The language is taken from the lang command-line switch first, then from the
                ' user's US_Locale row matched by domain user name, then from the stored Language
                ' setting with de-DE as default. CommandLine must be set before this runs.
                If CommandLine.Switches.ContainsKey("lang") Then
                    gmUiLanguage = CommandLine.Switches.Item("lang")

                Else
                    Dim strUserID = mdActiveDirectory.GetUserNameWithDomain
                    gmUiLanguage = MakeText(oDataEngine.ExecLayer.ExecuteScalar("SELECT US_Locale FROM Config_US_Users WHERE US_Group=@UserID",
                                                                           {DBLayer.NewParameter("@UserID", strUserID)}))
                    If IsEmpty(gmUiLanguage) Then
                        gmUiLanguage = GetSetting("Language", "de-DE")
                    End If
                End If

                ' The keys of the query result become the language list. An empty table disables
                ' both the Control-key chooser and the prompt further down.
                gmAvailableLanguages = oDataEngine.GetCollectionFromQuery("SELECT distinct IN_Language FROM Agentur_IN_Internationalisierung").Keys.ToList

                If gmAvailableLanguages.Count > 0 Then
                    ' Holding the Control key while this runs opens the language chooser, even
                    ' when a language was already found.
                    Dim ShiftLanguageSelect As Keys = Keys.Control
                    If KeyIsDown(ShiftLanguageSelect) Then
                        gmUiLanguage = SelectLanguage(gmAvailableLanguages)
                    End If
                End If

                ' Fallback
                If gmUiLanguage <> "de-DE" AndAlso gmUiLanguage.Length > 2 AndAlso Not gmAvailableLanguages.Contains(gmUiLanguage) AndAlso gmAvailableLanguages.Contains(gmUiLanguage.Left(2)) Then
                    gmUiLanguage = gmUiLanguage.Left(2)
                End If
                ' Wenn nichts gescheit eingestellt, Auswahlmaske!
                If gmUiLanguage <> "de-DE" AndAlso Not gmAvailableLanguages.Contains(gmUiLanguage) AndAlso gmAvailableLanguages.Count > 1 Then

                    ShowError($"The desired language ({gmUiLanguage}) is not available.")
                    gmUiLanguage = SelectLanguage(gmAvailableLanguages)
                    If Not gmAvailableLanguages.Contains(gmUiLanguage) Then
                        If gmAvailableLanguages.Contains("en-GB") Then
                            gmUiLanguage = "en-GB"
                        ElseIf gmAvailableLanguages.Contains("en-US") Then
                            gmUiLanguage = "en-US"
                        ElseIf gmAvailableLanguages.Contains("en") Then
                            gmUiLanguage = "en"
                        Else
                            gmUiLanguage = "de-DE"
                        End If
                    End If
                End If
            End If

            ' The shared error class gets only the two-letter part, for example en from en-GB.
            mimevel.common.csharp.MimevelError.ReturnMessageLanguage = gmUiLanguage.Left(2)

            ' For German the cache is never filled, so LOC returns the default text or the key for
            ' every lookup, and the source strings are shown as written.
            If gmUiLanguage = "de-DE" Then
                Return
            End If

            SyncLock gLocalizationCache
                ' The cache is filled only while it is empty, under a lock on the cache itself, so
                ' a later call with another language does not reload it. All available languages
                ' are loaded, not only the chosen one, which lets LOC fall back from fr-FR to fr.
                If gLocalizationCache.Count = 0 Then

                    Dim lstDuplicates As New List(Of String)

                    For Each strLanguage In gmAvailableLanguages
                        Dim dict As Dictionary(Of String, String) = Nothing
                        Using dr = oDataEngine.GetDataReaderFromQuery("SELECT IN_ID, IN_Language, IN_Text FROM Agentur_IN_Internationalisierung WHERE IN_Language=@langcode ORDER BY IN_Language", {DBLayer.NewParameter("@langcode", strLanguage)})
                            If dr IsNot Nothing Then
                                While dr.Read
                                    ' Keys and texts are decoded with mdDeEncode.Decode. The text
                                    ' column goes through MakeText first, while the key column is
                                    ' read with GetString, which throws on a database null.
                                    Dim strKey = mdDeEncode.Decode(dr.GetString(0))
                                    Dim strLang = dr.GetString(1)
                                    Dim strValue = mdDeEncode.Decode(MakeText(dr.GetValue(2)))

                                    If gLocalizationCache.TryGetValue(strLanguage, dict) = False Then
                                        dict = New Dictionary(Of String, String)
                                        gLocalizationCache.Add(strLanguage, dict)
                                    End If

                                    ' A key longer than three characters loses everything from its
                                    ' last slash, so Form/Label/1 is stored as Form/Label. Two
                                    ' rows that differ only after that slash therefore collide and
                                    ' are reported as duplicates.
                                    If strKey.Length > 3 AndAlso strKey.LastIndexOf("/"c) <> -1 Then
                                        strKey = strKey.Left(strKey.LastIndexOf("/"c))
                                    End If

                                    ' The first row for a key wins. Later rows with the same key
                                    ' are logged and collected, and after all languages are loaded
                                    ' every duplicate is shown in one message.
                                    If dict.ContainsKey(strKey) = False Then
                                        dict.Add(strKey, strValue)
                                    Else
                                        LogError("mdGlobals.InitLocalizations", $"Der Lokalisierungskey {strKey} wurde schon zum Cache hinzugefügt")
                                        lstDuplicates.Add(strKey)
                                    End If

                                End While
                            End If
                        End Using
                    Next

                    If lstDuplicates.Count > 0 Then
                        ShowInfo(_TF("Die Lokalisierungskeys ""{0}"" sind doppelt vorhanden." & vbCrLf &
                                     "Wenden Sie sich an den mimevel Support oder Ihren System-Administrator.", String.Join(""", """, lstDuplicates.ToArray))
                        )
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            LogException("mdGlobals.InitLocalizations", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the chooser with the available codes. A confirmed choice is also saved as the Language
    ''' setting, which InitLocalizations reads on the next start when no switch or user locale
    ''' applies. Any other dialog result returns Nothing.
    ''' </summary>
    Private Function SelectLanguage(oLstAvailableLanguages As List(Of String)) As String
        Dim frmT As New frmSelectUILanguage(oLstAvailableLanguages)
        If frmT.ShowDialog() = DialogResult.OK Then
            SetSetting("Language", frmT.Result)
            Return frmT.Result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Holds one pending update per control, keyed by the control. The dictionary also serves as
    ''' the lock for every read and write of that mapping.
    ''' </summary>
    Private gmoBackgroundUpdateTasks As New Dictionary(Of Object, BackgroundUpdateTask)

    Public Sub StartBackgroundUpdateTask(oTextBox As TextBox, asyncFunction As Func(Of String), Optional startDelayMS As Integer = 100)
        ' Shortcut for a TextBox: the result string is written into its Text on the UI thread.
        StartBackgroundUpdateTask(Of String)(oTextBox, Sub(result As String) oTextBox.Text = result, asyncFunction, startDelayMS)
    End Sub

    ''' <summary>
    ''' Only the most recently started task for a control may call setFunction. Starting a new task
    ''' cancels the previous token and replaces the entry, and a finishing task writes only if the
    ''' entry still refers to itself, removing the entry first. The startDelayMS sleep and
    ''' asyncFunction both run on a thread-pool thread, so asyncFunction must not touch UI controls.
    ''' </summary>
    Public Sub StartBackgroundUpdateTask(Of T)(oCtl As Control, setFunction As Action(Of T), asyncFunction As Func(Of T), Optional startDelayMS As Integer = 100)
        SyncLock gmoBackgroundUpdateTasks
            Dim oBackgroundUpdateTask As New BackgroundUpdateTask
            oBackgroundUpdateTask.Task = Task.Run(
                        Sub()
                            'Wait for UI Element to load completely and the form to be actually visible (if DialogResult is accessed too early for example, it will lead to a crash)
                            Threading.Thread.Sleep(startDelayMS)
                            ' A cancelled task stops before calling asyncFunction. The token is
                            ' also passed to Task.Run, so a task cancelled before it starts never
                            ' runs its body.
                            If oBackgroundUpdateTask.CancellationTokenSource.Token.IsCancellationRequested Then
                                Return
                            End If
                            Dim res = asyncFunction()
                            If Not oBackgroundUpdateTask.CancellationTokenSource.Token.IsCancellationRequested Then
                                Dim oKey = oCtl
                                Dim bRemoveForWrite As Boolean = False
                                'To avoid calling Invoke InSameThread => LockException (if this load isnt canceled by another one loosing synchronization between locks with other threads)
                                SyncLock gmoBackgroundUpdateTasks
                                    ' Equals compares the entry with this task's own object, so a
                                    ' task that a newer call has replaced finds a different entry
                                    ' and drops its result.
                                    bRemoveForWrite = gmoBackgroundUpdateTasks(oKey).Equals(oBackgroundUpdateTask)
                                    If bRemoveForWrite Then
                                        gmoBackgroundUpdateTasks.Remove(oKey)
                                    End If
                                End SyncLock
                                ' Invoke runs setFunction on the control's UI thread and waits for
                                ' it. It is called after leaving the lock, so the lock is not held
                                ' while the UI thread runs.
                                If bRemoveForWrite Then
                                    'Will synchronize the callback execution to the main thread
                                    oCtl.Invoke(Sub() setFunction(res))
                                End If
                            End If
                        End Sub, oBackgroundUpdateTask.CancellationTokenSource.Token
                    )
            If gmoBackgroundUpdateTasks.ContainsKey(oCtl) Then
                gmoBackgroundUpdateTasks(oCtl).CancellationTokenSource.Cancel()
                gmoBackgroundUpdateTasks.Remove(oCtl)
            End If
            gmoBackgroundUpdateTasks.Add(oCtl, oBackgroundUpdateTask)
        End SyncLock
    End Sub

    Public Sub Nop()
    End Sub

    Public Sub ExitApplication()
        ' ShuttingDown is set before Cleanup, so it already reads True while cleanup runs.
        ' Failures in Cleanup or Application.Exit are shown, after which Environment.Exit(0) ends
        ' the process with code 0 in every case, even if forms or threads are still alive.
        clSystemBoot.ShuttingDown = True
        Try
            clSystemBoot.Cleanup(Nothing)

            Application.Exit()
        Catch ex As Exception
            ShowError(ex)
        End Try

        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' This method will throw a NotSupportedException when called
    ''' use this for functionality which is not available yet
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub NotImplemented()
        Throw New System.NotSupportedException("This feature is not implemented or disabled")
    End Sub

    Friend Function GetNotYetInNetCore6Exception() As Exception
        Throw New System.NotSupportedException("not available in netcore / Diese Funktion ist noch nicht in der .Net Core 3.0 oder .Net 6.0 Edition verfügbar")
    End Function

    Friend Function GetStackTrace(Optional skipFrames As Integer = 1) As String
        ' skipFrames defaults to 1, which leaves out this function's own frame. True asks for file
        ' names and line numbers, and these appear only when symbol files are available.
        Return New StackTrace(skipFrames, True).ToString
    End Function

#Region "XmlSerializerCache"

    Public Sub HideSplash()
        frmSplash.HideSplash()
    End Sub

    ''' <summary>
    ''' Serializers keyed by a string built from type names; the dictionary also serves as the lock.
    ''' </summary>
    Private gmXmlSerializersCache As New Dictionary(Of String, XmlSerializer)

    Private Function GetCachedXmlSerializer(strKey As String, oType As Type, attrOverrides As System.Xml.Serialization.XmlAttributeOverrides, extraTypes() As Type, root As XmlRootAttribute, defaultNamespace As String, ByVal initFunc As Action(Of XmlSerializer)) As XmlSerializer
        ' Creation, insertion and initFunc all run under the lock, so initFunc is called once per
        ' key and a concurrent caller waits until it finishes. The key covers only types, so a
        ' later call for the same types with different overrides, root or namespace receives the
        ' serializer built by the first call.
        SyncLock gmXmlSerializersCache
            If Not gmXmlSerializersCache.ContainsKey(strKey) Then
                Dim oNewSerializer = New XmlSerializer(oType, attrOverrides, extraTypes, root, defaultNamespace)
                gmXmlSerializersCache.Add(strKey, oNewSerializer)
                If initFunc IsNot Nothing Then initFunc.Invoke(oNewSerializer)
            End If
            Return gmXmlSerializersCache(strKey)
        End SyncLock
    End Function

    Public Function GetCachedXmlSerializer(type As Type, attrOverrides As System.Xml.Serialization.XmlAttributeOverrides, extraTypes() As Type, root As XmlRootAttribute, Optional defaultNamespace As String = Nothing, Optional ByVal initFunc As Action(Of XmlSerializer) = Nothing) As XmlSerializer
        Dim builder As New Text.StringBuilder
        ' The key is the type's FullName and hash code, followed for each extra type by a comma,
        ' that type's FullName and again the main type's hash code. Extra types listed in a
        ' different order therefore produce a different key and a second serializer.
        builder.Append(type.FullName & type.GetHashCode())
        If extraTypes IsNot Nothing Then
            For Each oExtraType In extraTypes
                builder.Append(","c).Append(oExtraType.FullName & type.GetHashCode())
            Next
        End If
        Return GetCachedXmlSerializer(builder.ToString, type, attrOverrides, extraTypes, root, defaultNamespace, initFunc)
    End Function

    Friend Function GetCachedXmlSerializer(type As Type) As XmlSerializer
        ' Passes no overrides, extra types, root, namespace or init action, so it shares a cache
        ' entry with any other call for the same type that also has no extra types.
        Return GetCachedXmlSerializer(type, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

    Friend Function GetCachedXmlSerializer(type As Type, extraTypes() As Type, initFunc As Action(Of XmlSerializer)) As XmlSerializer
        Return GetCachedXmlSerializer(type, Nothing, extraTypes, Nothing, Nothing, initFunc)
    End Function

#End Region

    Friend Function IsTimeoutException(ex As Exception) As Boolean
        Return DBLayer.IsTimeOutException(ex)
    End Function

    Public Function ReadAllText(strPath As String) As String
        ' Existence is checked through clArchiveStorage, but the file is then opened directly with
        ' File.Open. FileShare.ReadWrite lets it read a file that another process holds open for
        ' writing. A missing file shows a hint and returns an empty string. StreamReader detects a
        ' byte-order mark and otherwise reads UTF-8.
        If Not clArchiveStorage.Exists(strPath) Then
            ShowHint(_TF("Die Datei ""{0}"" konnte nicht gefunden werden!", strPath))
            Return ""
        Else
            Using oStream As System.IO.Stream = System.IO.File.Open(strPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                Using oReader As New System.IO.StreamReader(oStream)
                    Return oReader.ReadToEnd()
                End Using
            End Using
        End If
    End Function

    Public Function ReadAllBytes(strPath As String) As Byte()
        ' Unlike ReadAllText, the content is read through clArchiveStorage's own stream. A missing
        ' file shows a hint and returns an empty array.
        If Not clArchiveStorage.Exists(strPath) Then
            ShowHint(_TF("Die Datei ""{0}"" konnte nicht gefunden werden!", strPath))
            Return New Byte() {}
        Else
            Using oStream As System.IO.Stream = clArchiveStorage.OpenArchiveFileStreamForReading(strPath, True)
                Return ReadAllBytes(oStream)
            End Using
        End If
    End Function

    Public Function ReadAllBytes(oStm As System.IO.Stream) As Byte()
        ' The initial capacity comes from Length, so the stream must support Length, and CInt
        ' throws OverflowException for streams longer than Integer.MaxValue bytes.
        Dim oMemStream As New System.IO.MemoryStream(CInt(oStm.Length))
        CopyStream(oStm, oMemStream)
        Return oMemStream.ToArray()
    End Function

#Region "Shared"

    Public Function GetConnectionId(ByVal oConnection As Common.DbConnection) As String
        If oConnection Is Nothing Then Return ""
        ' ClientConnectionId is looked up by reflection so that any DbConnection can be passed. A
        ' provider without that property gets a fixed placeholder text, and Nothing gives an empty
        ' string.
        Dim oPInfo As Reflection.PropertyInfo = oConnection.GetType.GetProperty("ClientConnectionId", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.GetProperty)
        If oPInfo IsNot Nothing Then
            Return CType(oPInfo?.GetValue(oConnection, Nothing), Guid).ToString
        Else
            Return ("<ClientConnectionId needs .net 4.5>")
        End If
    End Function

    Public Function GetSPID(ByVal oConnection As Common.DbConnection, ByVal oTransaction As Common.DbTransaction) As String
        Dim strSPID As String = "unknown"
        Try
            ' The command is enlisted in the given transaction because SqlClient rejects commands
            ' on a connection with an open local transaction unless the command carries that
            ' transaction. Any failure is traced and yields unknown.
            Dim oCmd As Common.DbCommand = oConnection.CreateCommand
            If oTransaction IsNot Nothing Then
                oCmd.Transaction = oTransaction
            End If
            oCmd.CommandText = DBLayer.SQL_GET_SPID
            strSPID = MakeText(oCmd.ExecuteScalar())
        Catch ex As Exception
            TraceWarn(ex.ToString)
        End Try
        Return strSPID
    End Function

    Public Function GetSPID(ByVal Execlayer As clExecLayer, ByVal oTransaction As Common.DbTransaction) As String
        Dim strSPID As String = "unknown"
        Try
            ' Runs the same SPID query through the ExecLayer; failures are traced and yield
            ' unknown.
            strSPID = MakeText(Execlayer.ExecuteScalar(DBLayer.SQL_GET_SPID))
        Catch ex As Exception
            TraceWarn(ex.ToString)
        End Try
        Return strSPID
    End Function

    Private Function MakeSqlString(ByVal text As String) As String
        ' Doubles every single quote and wraps the text as an N-prefixed Unicode literal, so it's
        ' becomes N'it''s'.
        Return ("N'" & MakeText(text).Replace("'", "''") & "'")
    End Function
#End Region

    Public Sub ShowToast(ByVal strMessage As String)
        ShowTrayNotification(strMessage)
    End Sub

    Public Sub ShowTrayNotification(ByVal strMessage As String)
        ' Falls back to an error dialog when the main form is not frmMain or the process runs
        ' ConsoleOnly. Otherwise one NotifyIcon is created on first use with frmMain's icon and
        ' kept in moNotificationIcon. Each call shows a warning balloon with a 2000 ms timeout and
        ' registers the icon with the main form again.
        If TypeOf mdGlobals.GetMainForm()?.Form IsNot frmMain OrElse ConsoleOnly Then
            ShowError(strMessage)
            Return
        End If
        If moNotificationIcon Is Nothing Then
            moNotificationIcon = New NotifyIcon
            moNotificationIcon.Icon = frmMain.GetInstance.Icon
            moNotificationIcon.Text = SoftwareName
            moNotificationIcon.Visible = True
        End If
        moNotificationIcon.ShowBalloonTip(2000, SoftwareName, strMessage, ToolTipIcon.Warning)
        CType(GetMainForm()?.Form, frmMain).RegisterComponent(moNotificationIcon)
    End Sub
    Private moNotificationIcon As NotifyIcon = Nothing


    ''' <summary>
    ''' Convenience function for generating SQL query parameters 
    ''' </summary>
    ''' <param name="strName">The parameter name</param>
    ''' <param name="oValue">The parameter value</param>
    ''' <returns>The parameter as DbParameter instance</returns>
    Public Function SqlParam(ByVal strName As String, ByVal oValue As Object) As Common.DbParameter
        ' Nothing becomes DBNull.Value, so the provider sends SQL NULL for a missing value.
        Return DBLayer.NewParameter(strName, If(oValue Is Nothing, System.DBNull.Value, oValue))
    End Function

    Public Function JoinNonEmpty(ByVal strSeparator As String, ByVal ParamArray Parts As String()) As String
        ' Skips Nothing and empty parts and puts the separator only between the parts it keeps:
        ' JoinNonEmpty(", ", "A", "", Nothing, "B") returns "A, B", and with no kept parts the
        ' result is an empty string.
        Dim oResult As New System.Text.StringBuilder()
        For Each str As String In Parts
            If Not String.IsNullOrEmpty(str) Then
                If (oResult.Length > 0) Then
                    oResult.Append(strSeparator)
                End If
                oResult.Append(str)
            End If
        Next
        Return oResult.ToString
    End Function

    ''' <summary>
    ''' Releases ressources of an object, then disposes it and sets it to nothing
    ''' </summary>
    ''' <typeparam name="T">Type of the tor object</typeparam>
    ''' <param name="obj">The object</param>
    ''' <remarks></remarks>
    Public Sub DisposeAndSetNothing(Of T As IDisposable)(ByRef obj As T)
        If obj IsNot Nothing Then
            Try
                ' The caller's variable is cleared before Dispose runs, so it is Nothing even when
                ' Dispose throws. That exception is traced and not rethrown.
                Dim innerObject = CType(obj, IDisposable)
                obj = Nothing
                innerObject.Dispose()
            Catch ex As Exception
                TraceWarn(ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs method directly when already on the captured context. Throws MimevelException when no
    ''' context has been captured.
    ''' </summary>
    Public Sub InvokeInMainThread(method As Action, Optional bUsePost As Boolean = False)
        Dim oException As Exception = Nothing
        ' A call that is already on the captured context runs method inline and returns. From
        ' another thread, bUsePost True takes the Send branch, which blocks until method has run
        ' and rethrows any exception it raised on this thread. False takes the Post branch, which
        ' queues method and returns at once, so its exceptions surface on the context's thread.
        If gmSynchronizationContext IsNot Nothing Then
            If gmSynchronizationContext IsNot Threading.SynchronizationContext.Current Then
                If bUsePost Then
                    gmSynchronizationContext.Send(Sub()
                                                      Try
                                                          method()
                                                      Catch ex As Exception
                                                          oException = ex
                                                      End Try
                                                  End Sub, Nothing)
                Else
                    gmSynchronizationContext.Post(Sub() method(), Nothing)
                End If
                If oException IsNot Nothing Then
                    Throw oException
                End If
            Else
                method()
                Return
            End If
        Else
            Throw New MimevelException("gmSynchronizationContext is nothing")
        End If
    End Sub

    Friend Function GetExtendedErrorMessage(ex As Exception) As String
        ' Appends only the first inner exception's message, in parentheses, and only when it
        ' differs from the outer one: an outer Failed with an inner Timeout gives Failed
        ' (Timeout). Deeper inner exceptions are ignored.
        Dim strMessage = ex.Message
        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> strMessage Then
            strMessage = strMessage & " (" & ex.InnerException.Message & ")"
        End If
        Return strMessage
    End Function

    Public Function GetFileHash(strFilename As String) As String
        ' Returns an empty string for an empty name but Nothing when hashing fails, because a
        ' failed GetFileHashAndSize yields the default tuple.
        Return GetFileHashAndSize(strFilename).Item1
    End Function

    Public Function GetFileHashAndSize(strFilename As String) As (String, Long?)
        ' An empty name gives an empty hash and no size without touching storage. Errors from
        ' clArchiveStorage are logged as a warning and turned into the default tuple, with both
        ' parts Nothing.
        If IsEmpty(strFilename) Then
            Return ("", Nothing)
        Else
            Try
                Return clArchiveStorage.GetFileSizeAndHash(strFilename)
            Catch ex As Exception
                LogWarning("mdGlobals.GetFileHash", "could not calculate file hash of " & strFilename & ": " & ex.Message, Nothing)
                Return Nothing
            End Try
        End If
    End Function

    Public Sub GetTemporaryFileFromCache(sessionID As String, key As String, ByRef filename As String, ByRef data As Byte())
        ' Reads two entries from the current session's cache: the file name under
        ' sessionID/key/filename and the bytes under sessionID/key. A missing session or file name
        ' throws, while missing bytes only leave data as Nothing. The global SessionInfo is used
        ' whatever sessionID contains; sessionID only forms part of the key.
        Dim nCacheState As Integer = 0
        Dim strCacheKey = sessionID & "/" & key
        Dim oSessionInfo = SessionInfo
        If oSessionInfo Is Nothing Then
            Throw New MimevelException("Could no longer retrieve temporary file (session lost)")
        End If
        filename = CStr(oSessionInfo.Cache.GetCacheEntry(strCacheKey & "/filename", nCacheState))
        If filename Is Nothing Then
            Throw New MimevelException("Could no longer retrieve temporary file (file not found in session cache)")
        End If
        data = CType(oSessionInfo.Cache.GetCacheEntry(strCacheKey, nCacheState), Byte())
    End Sub

#Region "Language Support"

    ''' <summary>
    ''' Maps a language code to a dictionary of localization keys and texts. Only InitLocalizations
    ''' writes it, under a lock on this object; LOC reads it without locking.
    ''' </summary>
    Private gLocalizationCache As New Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Maps each key that _T could not translate to its default text, keeping the first occurrence.
    ''' Both public accessors return this live dictionary itself.
    ''' </summary>
    Private gmMissingLocalizations As New Dictionary(Of String, String)


#Disable Warning BC42304 ' Das XML-Element "param" enthält keinen Parameter, der das Parameter "strKey" vom Element "Function LOC" benennt.
    ''' <summary>
    ''' Loads a localization value with a given key and a target language
    ''' </summary>
    ''' <param name="strKey">The localization key</param>
    ''' <param name="strTargetLanguage">The target localization</param>
    ''' <returns>The localized text or the key if an error occured</returns>
    ''' <remarks>Should be called with strTargetLanguage=gmUILanguage</remarks>
    Public Function LOC(ByVal strKey As String, ByVal strTargetLanguage As String, Optional strDefaultText As String = Nothing) As String
#Enable Warning BC42304 ' Das XML-Element "param" enthält keinen Parameter, der das Parameter "strTargetLanguage" vom Element "Function LOC" benennt.
        ' An empty cache, as after a German start or before InitLocalizations, returns the default
        ' text or the key at once. A regional code that finds nothing retries once with its
        ' lower-cased two-letter prefix: de-AT finds nothing and recurses as de, which has no dash
        ' and so returns the default or key. When no default is given, the key instance itself is
        ' returned, which _T detects by reference.
        If gLocalizationCache.Count = 0 Then
            Return If(strDefaultText, strKey)
        End If
        Dim dict As Dictionary(Of String, String) = Nothing
        Dim strValue As String = Nothing

        If gLocalizationCache.TryGetValue(strTargetLanguage, dict) Then
            dict.TryGetValue(strKey, strValue)
        End If
        If (strValue Is Nothing AndAlso strTargetLanguage.Length >= 2 AndAlso strTargetLanguage.Contains("-"c)) Then ' Fallback auf allgemeine Sprache before default value
            Return LOC(strKey, strTargetLanguage.Left(2).ToLower, strDefaultText)
        End If

        If strValue Is Nothing Then
            strValue = If(strDefaultText, strKey)
        End If
        Return strValue
    End Function

    Public Function getMissingLocalizations() As Dictionary(Of String, String)
        Return (gmMissingLocalizations)
    End Function

    ''' <summary>
    ''' Loads a localization value with a given key and the current language code
    ''' </summary>
    ''' <param name="strKey">The localization key</param>
    ''' <param name="arrParameters">Optional parameters which fills {0}, {1} etc. of the localization string</param>
    ''' <returns>The localized text with format substitution or the key if an error occured</returns>
    Public Function _TF(ByVal strKey As String, ByVal ParamArray arrParameters() As Object) As String
        ' Formats the translated text, so the placeholders in the translation must match
        ' arrParameters; a translation containing {2} with only two arguments throws
        ' FormatException.
        Return String.Format(_T(strKey), arrParameters)
    End Function

    ''' <summary> Wie _TF, ohne Übersetzung: setzt arrParameters in {0}, {1} ... von strFormat ein.</summary>
    Public Function _F(ByVal strFormat As String, ByVal ParamArray arrParameters() As Object) As String
        Return String.Format(strFormat, arrParameters)
    End Function

    ''' <summary>
    ''' Loads a localization value with a given key and the current language code or use Default Text
    ''' </summary>
    ''' <param name="strKey">The localization key can be null</param>
    ''' <param name="strDefault">The value is returned if there is no localizationtranslation</param>
    ''' <param name="arrParameters">Optional parameters which fills {0}, {1} etc. of the localization string</param>
    ''' <returns>The localized text with format substitution or the key if an error occured</returns>
    Public Function _TFKey(ByVal strKey As String, ByVal strDefault As String, ByVal ParamArray arrParameters() As Object) As String
        ' Looks up strKey with strDefault as the fallback, then formats the result. With strKey
        ' Nothing, the default is formatted as it stands.
        Return String.Format(_T(strKey, strDefault), arrParameters)
    End Function

    ''' <summary>
    ''' String wrapper whose concatenation with &amp; (either side) or + (TString on the left) keeps
    ''' the TString type, and which converts implicitly back to String.
    ''' </summary>
    Public Class TString
        Private mstrText As String
        Public Sub New(ByVal strText As String)
            mstrText = strText
        End Sub
        Public Shared Widening Operator CType(o As TString) As String
            Return (o.mstrText)
        End Operator
        Public ReadOnly Property Text As String
            Get
                Return (mstrText)
            End Get
        End Property
        Public Shared Operator &(ByVal str1 As String, ByVal str2 As TString) As TString
            Return (New TString(str1 & str2.Text))
        End Operator

        Public Shared Operator &(ByVal str1 As TString, ByVal str2 As String) As TString
            Return (New TString(str1.Text & str2))
        End Operator

        Public Shared Operator +(ByVal str1 As TString, ByVal str2 As String) As TString
            Return (New TString(str1.Text & str2))
        End Operator

        Public Overrides Function ToString() As String
            Return (mstrText)
        End Function
    End Class

#Disable Warning BC42304 ' Das XML-Element "param" enthält keinen Parameter, der das Parameter "strDefaultText" vom Element "Function _T" benennt.
    ''' <summary>
    ''' Loads a localization value with a given key and the current language code
    ''' </summary>
    ''' <param name="strKey">The localization key</param>
    ''' <returns>The localized text or the key if an error occured</returns>
    Public Function _T(ByVal strKey As String, Optional strDefaultText As String = Nothing) As String
#Enable Warning BC42304 ' Das XML-Element "param" enthält keinen Parameter, der das Parameter "strDefaultText" vom Element "Function _T" benennt.
        ' A Nothing key returns strDefaultText unchanged, which may be Nothing. Otherwise the
        ' default falls back to the key as passed, before trimming: _T("  Save  ") with no
        ' translation returns "  Save  ", while the lookup and the missing-entry record use Save.
        If strKey Is Nothing Then Return strDefaultText
        If strDefaultText Is Nothing Then strDefaultText = strKey
        strKey = strKey.Trim
        If IsEmpty(strKey) Then
            ' The TString converts straight back to String through its widening operator because
            ' the function returns String. This early return also skips the debug marker and the
            ' \n replacement.
            Return New TString(strDefaultText)
        End If
        Dim strValue As String = LOC(strKey, gmUiLanguage)
        ' Reference comparison: the text counts as untranslated only when LOC hands back this very
        ' key instance, and then it is recorded once in gmMissingLocalizations.
        If strValue Is strKey Then
            strValue = If(strDefaultText, strKey)
            SyncLock gmMissingLocalizations
                If Not gmMissingLocalizations.ContainsKey(strKey) Then
                    gmMissingLocalizations.Add(strKey, strValue)
                End If
            End SyncLock
        End If

        ' MARK_LOCALIZED_TEXTS prefixes *L* to every text that reaches this point, translated or
        ' not. Afterwards the literal two-character sequence \n is turned into CRLF.
        If IsDebugFlagTrue("MARK_LOCALIZED_TEXTS", False) Then
            strValue = "*L*" & strValue
        End If
        strValue = strValue.Replace("\n", vbCrLf)

        Return strValue
    End Function

    Public Function MissingLocalizations() As Dictionary(Of String, String)
        ' Same live dictionary as getMissingLocalizations.
        Return gmMissingLocalizations
    End Function

    Public Function _Option(ByVal strText As String, ByVal nReturnValue As Integer) As _TextWithValue
        Return New _TextWithValue(strText, nReturnValue)
    End Function

    ''' <summary>
    ''' Option text with an optional return value, rendered as text|value for task dialogs. -1 means
    ''' no value, and translation through _T happens again at every rendering, not at construction.
    ''' </summary>
    Public Class _TextWithValue
        Private strText As String
        Private nReturnValue As Integer = -1
        Private mbTranslate As Boolean = True

        ''' <summary>
        ''' vo_RetVal (RetVal > 0 and < 1000 is forbidden and reserved) for ConfirmCancel
        ''' </summary>
        ''' <param name="strText"></param>
        ''' <param name="nReturnValue"></param>
        ''' <param name="bTranslate"></param>
        Public Sub New(strText As String, nReturnValue As Integer, Optional bTranslate As Boolean = True)
            Me.strText = strText
            Me.nReturnValue = nReturnValue
            Me.mbTranslate = bTranslate
        End Sub

        Public Sub New(strText As String)
            ' Parses the text|value form: "Yes|1001" gives text Yes and value 1001. A non-numeric
            ' part such as "Yes|x" sets the value to 0 through TryParse and then renders as Yes|0.
            ' Without a pipe the value stays -1, and this constructor always translates.
            Dim splitted = strText.Split("|"c)
            Me.strText = splitted(0)
            If splitted.Length > 1 Then
                Integer.TryParse(splitted(1), nReturnValue)
            End If
        End Sub

        ''' <summary>
        ''' Narrowing from String parses the pipe form, and widening back yields the translated
        ''' option string, so a round trip translates the text part.
        ''' </summary>
        Public Shared Narrowing Operator CType(p1 As String) As _TextWithValue
            Return New _TextWithValue(p1)
        End Operator

        Public Shared Widening Operator CType(p1 As _TextWithValue) As String
            Return p1.ToTaskDialogOptionString
        End Operator

        Public Overrides Function ToString() As String
            Return ToTaskDialogOptionString()
        End Function

        Public Function ToTaskDialogOptionString() As String
            If nReturnValue > -1 Then
                Return MakeOptionString(Translate(strText), nReturnValue)
            End If
            Return Translate(strText)
        End Function

        Private Function Translate(strText As String) As String
            ' Skips _T when the option was created with bTranslate False.
            If mbTranslate = False Then Return strText
            Return _T(strText)
        End Function

        Public Shared Function MakeOptionString(strText As String, nReturnValue As Integer) As String
            Return strText & "|" & nReturnValue
        End Function

        Friend Shared Function ToTaskDialogOptions(arrOptions As _TextWithValue()) As String()
            Return Array.ConvertAll(arrOptions, Function(x) x.ToTaskDialogOptionString())
        End Function
    End Class

    Public Class clOptionsCollection(Of T)
        Private oOptions As New List(Of TextWithValueEx)

        Public Class TextWithValueEx
            Inherits _TextWithValue
            Private _Value As T

            Public Sub New(strText As String, retval As Integer, value As T)
                MyBase.New(strText, retval)
                _Value = value
            End Sub

            Public ReadOnly Property Value As T
                Get
                    Return _Value
                End Get
            End Property
        End Class

        Public Sub Add(strText As String, value As T)
            ' Return values are assigned from 1000 upward in Add order: the first option gets 1000
            ' and the second 1001, so ValueFromRetVal(1001) returns the second value. Any value
            ' below 1000 gives Nothing, the default of T, and a value past the last option throws
            ' ArgumentOutOfRangeException from the list indexer.
            oOptions.Add(New TextWithValueEx(strText, oOptions.Count + 1000, value))
        End Sub

        Public Function ToArray() As _TextWithValue()
            Return (oOptions.ToArray())
        End Function

        Public Function ValueFromRetVal(retVal As Integer) As T
            If retVal < 1000 Then Return Nothing
            Return oOptions(retVal - 1000).Value
        End Function

    End Class

#End Region


#Region "IDisposable"

    ''' <summary>
    ''' Generic implementation of IDisposable for classes.
    ''' </summary>
    Public Class clDisposable
        Implements IDisposable


#Region "IDisposable Support"
        ' To detect redundant calls

        Private moDisposeHandler As Action

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Constructor with Dispose handler
        ''' </summary>
        Public Sub New(ByVal oDisposeHandler As Action)
            moDisposeHandler = oDisposeHandler
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Sub Dispose(ByVal disposing As Boolean)
            OnDispose(disposing)
        End Sub

        Protected Overridable Sub OnDispose(ByVal disposing As Boolean)
            ' The handler runs at most once, on the first Dispose, and never when none was given.
            ' A subclass that overrides OnDispose must call the base version to keep that
            ' behaviour and the disposed flag.
            If Not Me.disposedValue AndAlso moDisposeHandler IsNot Nothing Then
                moDisposeHandler.Invoke()
            End If
            Me.disposedValue = True
        End Sub

        ' Visual Basic added this code to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private disposedValue As Boolean
#End Region

    End Class

#End Region


    ''' <summary>
    ''' Custom global variables (e.g. Connections or Options)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clGlobalObjects
        Inherits Dictionary(Of String, Object)

        ''' <summary>
        ''' Unlike the dictionary indexer, Item returns Nothing for an unknown name instead of
        ''' throwing. Get(Of T) converts that result with CType, so a missing Integer entry reads as
        ''' 0. Add goes through AddOrSet instead of Dictionary.Add.
        ''' </summary>
        Public Shadows Function Item(ByVal name As String) As Object
            Dim o As Object = Nothing
            TryGetValue(name, o)
            Return (o)
        End Function

        Public Function [Get](Of T)(ByVal name As String) As T
            Return CType(Item(name), T)
        End Function

        Public Overloads Sub Add(ByVal name As String, ByVal value As Object)
            Me.AddOrSet(name, value)
        End Sub
    End Class

    Public MustInherit Class clFormWrapper
        Implements IWin32Window

        ''' <summary>
        ''' Dummy wraps a Nothing control.
        ''' </summary>
        Public Shared Dummy As clFormWrapper = New clWinformsParentForm(Nothing)

        ''' <summary>
        ''' Wrapping a Control always yields a clWinformsParentForm, and Nothing stays Nothing. The
        ''' reverse conversion uses DirectCast, so it works only for that subclass and throws
        ''' InvalidCastException for any other.
        ''' </summary>
        Public Shared Widening Operator CType(oForm As Control) As clFormWrapper
            If oForm Is Nothing Then Return Nothing
            Return New clWinformsParentForm(oForm)
        End Operator

        Public Shared Widening Operator CType(oIForm As clFormWrapper) As Control
            If oIForm Is Nothing Then Return Nothing
            Return DirectCast(oIForm, clWinformsParentForm).Control
        End Operator

        Public MustOverride Function Invoke(value As Func(Of Object)) As Object

        Public MustOverride ReadOnly Property InvokeRequired As Boolean

        Friend MustOverride ReadOnly Property Control As Control

        Friend MustOverride ReadOnly Property Form As Form

        Public MustOverride ReadOnly Property Name As String

        ''' <summary>
        ''' Represents the window handle.
        ''' </summary>
        Public MustOverride ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
        Public MustOverride ReadOnly Property IsHandleCreated As Boolean
    End Class

    Public Class DalmeRiaServices
        ''' <summary>
        ''' Each member forwards its arguments unchanged to mdToolsPrivate or frmExeUpdate.
        ''' </summary>
        Public Shared Sub InitMimevelSupportUserChooser(oForm As Form)
            mdToolsPrivate.InitMimevelSupportUserChooser(oForm)
        End Sub

        Public Shared Sub CheckCurrentStable(oDataBlock As clDataBlock)
            frmExeUpdate.CheckCurrentStable(oDataBlock)
        End Sub

        Public Shared Function GetUserDatabaseInformationForStatusbar(oDataBlock As clDataBlock) As String
            Return mdToolsPrivate.GetUserDatabaseInformationForStatusbar(oDataBlock)
        End Function

    End Class

    Public Class clLocalizableException
        Inherits Exception

        ''' <summary>
        ''' Message returns this stored localized text, and both constructors also hand the same
        ''' text to the base Exception.
        ''' </summary>
        Protected localizedMessage As String

        Public Sub New(strKey As String, strOriginalMessage As String, strLocalizedMessage As String)
            MyBase.New(strLocalizedMessage)
            Me.localizedMessage = strLocalizedMessage
        End Sub

        Public Sub New(strKey As String, strOriginalMessage As String, strLocalizedMessage As String, innerException As Exception)
            MyBase.New(strLocalizedMessage, innerException)
            Me.localizedMessage = strLocalizedMessage
        End Sub

        Public ReadOnly Property UntranslatedMessage As String
            Get
                Return MyBase.Message
            End Get
        End Property

        Public Overrides ReadOnly Property Message As String
            Get
                Return localizedMessage
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function
    End Class

    Public Class clLocalizedException
        Inherits clLocalizableException

        ''' <summary>
        ''' The single-string constructor translates strMessage with _T. The ParamArray constructor
        ''' only formats strMessage with oParams and does not translate it. A call with a single
        ''' string argument binds to the first constructor.
        ''' </summary>
        Public Sub New(strMessage As String)
            MyBase.New(strMessage, strMessage, _T(strMessage))
        End Sub

        Public Sub New(strMessage As String, ParamArray oParams() As String)
            MyBase.New(strMessage, strMessage, String.Format(strMessage, oParams))
        End Sub

        Public Sub New(strMessage As String, innerException As Exception)
            MyBase.New(strMessage, strMessage, _T(strMessage), innerException)
        End Sub

    End Class

    Public Class clLocalizedExceptionWithKey
        Inherits clLocalizableException

        ''' <summary>
        ''' _T receives strDefaultText as its key; strKey is only passed on to the base constructor.
        ''' </summary>
        Public Sub New(strKey As String, strDefaultText As String)
            MyBase.New(strKey, strDefaultText, _T(strDefaultText))
        End Sub
    End Class

    Private Class BackgroundUpdateTask
        ''' <summary>
        ''' The task handle and its own cancellation source, created for each
        ''' StartBackgroundUpdateTask call.
        ''' </summary>
        Friend Task As Threading.Tasks.Task
        Friend CancellationTokenSource As New Threading.CancellationTokenSource
    End Class

    ''' <summary>
    ''' Waits for default session info to be initialized async until task is complete
    ''' </summary>
    ''' <returns>The task and the operation finishes</returns>
    Public Async Function WaitForDefaultSessionInfoInitialized() As Task
        ' Blocks a thread-pool thread on WaitOne until a non-null DefaultSessionInfo is assigned.
        ' The task completes at once if that has already happened and never completes if it never
        ' does.
        Await Task.Run(Sub() moDefaultSessionInfoInitialized.WaitOne())
    End Function

End Module
