' Holds the fixed settings and shared state for configuration management: the repository paths for
' each kind of configuration, the table IDs grouped by category, and the caches for rows and fetch
' state. Every table ID list is turned into TableMap entries, and IDs that TableMap does not
' contain are dropped without error. The static lists are resolved once, when the module is first
' used, so the result depends on what TableMap holds at that moment. TablePathMapping and
' ElementConfigTables are built on their first read, inside a SyncLock on their own dictionary,
' and later reads return the same instance.
Imports eAgentur.Fachlich
Imports Newtonsoft.Json
Imports System.Net.WebRequestMethods
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Module mdConfigurationManagement

    Friend Const ConfigurationOwner As String = "configuration"
    ''' <summary>
    ''' Ends with a slash, unlike most literal paths in mcolTablePathMapping; two tables there share
    ''' this path.
    ''' </summary>
    Public Const ProductConfigurationBasePath As String = "ixberen/product/"

    '
    'Note: accounting config base path changed to "ixberen/accounting/" with version 3.30.7.x
    'Reason: vorgangsdaten must be transferred identical with mandantenkopie between mandantenwerkstatt,
    'that means not only filename should be with mandantenkey but also the path should contain it
    'Due backwards compatibility, 'ixberen/config/accounting/' should be transferred too -just for reading
    '
    Public Const AccountingConfigurationBasePath As String = "ixberen/accounting/"
    Friend Const IssuerConfigurationBasePath As String = "ixberen/issuer/"
    Public Const FieldMapBasePath As String = "ixberen/config/fieldmap/t"
    Public Const GlobalSettingsPath As String = "ixberen/config/settings/"
    ''' <summary>
    ''' Prefix for the tables that TablePathMapping adds only when their TableMap ID is present; the
    ''' entity name follows it directly, because the prefix already ends in a slash.
    ''' </summary>
    Friend Const DalmeRiaBasePath As String = "dalmeRia/"
    Friend Const MandatorConfigFileName As String = "MandatorConfig.xml"

    ''' <summary>
    ''' The value of each of these question keys equals its constant name.
    ''' </summary>
    Private Const SUBMIT_POSSIBLE_NEW_DEFAULT_FIELDS_QUESTION As String = "SUBMIT_POSSIBLE_NEW_DEFAULT_FIELDS_QUESTION"
    Private Const DELETE_OBSOLETE_FILES_ON_SERVER_QUESTION As String = "DELETE_OBSOLETE_FILES_ON_SERVER_QUESTION"
    Private Const DELETE_DATA_IN_MASTER_QUESTION As String = "DELETE_DATA_IN_MASTER_QUESTION"
    Private Const DELETE_LOCAL_CUSTOM_FIELD_AND_COLUMN_QUESTION As String = "DELETE_LOCAL_CUSTOM_FIELD_AND_COLUMN_QUESTION"
    ''' <summary>
    ''' This matches a language folder and a file suffix of two characters each, e.g.
    ''' "ixberen/language/de/texts_de.xml". The "." outside "\." matches any character.
    ''' </summary>
    Private Const i18nPathpattern As String = "^ixberen\/language\/..\/.*_..\.xml"

    Private moXMLFieldMap As System.Xml.XmlDocument

    ''' <summary>
    ''' Default excluded field IDs; ExcludeFields merges the database setting into this array on its
    ''' first read.
    ''' </summary>
    Private marrExcludeFields As String() = {
        "9D802", "9D804", "9D805", "9D806", "9D810", "90810", "90811",
        "7Q803", "G266P", "B0620", "8C6P7", "2G698", "616B2", "616B0", "29650", "57802", "21406", "2A809", "7Q898", "613B2"}

    ''' <summary>
    ''' Maps one field ID to another field ID with the same two-character table prefix, e.g. "7Q812"
    ''' to "7Q810".
    ''' </summary>
    Private marrTrippleKeyOwnerFields As New Dictionary(Of String, String) From {
        {"9S804", "9S805"},
        {"7Q812", "7Q810"}
    }

    ''' <summary>
    ''' Set by ExcludeFields so that the merge and the handler registration run only on the first
    ''' read.
    ''' </summary>
    Private mbExcludeFieldsInitialized As Boolean = False

    Private Const MandatorFilePathDelimiter As Char = "/"c

    ''' <summary>
    ''' Two-character table IDs, returned by NonSubRowTables as this same array instance.
    ''' </summary>
    Private marrNonSubRowTables As String() = {
        "62", "97", "90", "91", "33", "59", "9H", "79", "12", "18", "2G", "58", "6U", "7N", "7P", "7S", "B1", "B9", "06", "9D", "64", "8E", "46", "56", "57", "5B"}

    ''' <summary>
    ''' Each key is a two-character table ID, and each value holds field IDs that begin with that
    ''' ID, e.g. "9S" gives "9S800" and "9S606". NameFields returns this same instance.
    ''' </summary>
    Private mcolNameFields As New Dictionary(Of String, String()) From {
        {"90", {"90001"}},
        {"A0", {"A0800"}},
        {"9H", {"9H800"}},
        {"18", {"18800"}},
        {"58", {"58800"}},
        {"12", {"12800"}},
        {"6U", {"6U800"}},
        {"2G", {"2G800"}},
        {"7S", {"7S800"}},
        {"7N", {"7N800"}},
        {"B1", {"B1800"}},
        {"B9", {"B9800"}},
        {"9D", {"9D800"}},
        {"7Q", {"7Q812", "7Q813", "7Q801"}},
        {"56", {"56800"}},
        {"57", {"57800"}},
        {"5B", {"5B800"}},
        {"9S", {"9S800", "9S606"}},
        {"9R", {"9R800", "9R802"}}
        }

    ''' <summary>
    ''' Key is a table ID, and the value lists the IDs of its dependent tables or is Nothing.
    ''' ElementConfigTables resolves these on first read. Several keys ("21", "2A", "H0", "23")
    ''' share "B0" as their dependent.
    ''' </summary>
    Private ReadOnly mcolElementConfigTableIDs As New Dictionary(Of String, String()) From {
        {"62", Nothing},
        {"97", Nothing},
        {"90", Nothing},
        {"91", Nothing},
        {"A0", {"A1", "A2"}},
        {"33", Nothing},
        {"59", Nothing},
        {"9H", Nothing},
        {"79", {"73"}},
        {"12", Nothing},
        {"18", Nothing},
        {"2G", Nothing},
        {"58", Nothing},
        {"6U", Nothing},
        {"7N", {"7P"}},
        {"7S", {"77"}},
        {"B1", Nothing},
        {"B9", Nothing},
        {"06", Nothing},
        {"21", {"B0"}},
        {"9D", Nothing},
        {"64", Nothing},
        {"2A", {"B0"}},
        {"9S", {"7Q"}},
        {"8E", Nothing},
        {"46", Nothing},
        {"56", Nothing},
        {"57", Nothing},
        {"93", Nothing},
        {"5B", Nothing},
        {"9R", Nothing},
        {"H0", {"B0"}},
        {"23", {"B0"}},
        {"24", Nothing},
        {"98", {"99"}}
        }

    ''' <summary>
    ''' Empty until the first read of ElementConfigTables; that property uses Count = 0 as its "not
    ''' yet built" test.
    ''' </summary>
    Private ReadOnly mcolElementConfigTables As New Dictionary(Of TableMap.Entry, TableMap.Entry())

    ''' <summary>
    ''' Table with config data per mandator
    ''' </summary>
    Private ReadOnly mColSystemConfigTables As List(Of TableMap.Entry) =
        ({"62", "97", "90", "91", "A0", "33", "59", "9H", "79", "12", "18", "2G", "58", "6U", "7N", "7S", "B1", "B9", "06", "21", "9D", "64", "2A", "8E", "56", "57", "08", "5B", "98"}.
            Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap.Item(x))).ToList

    ''' <summary>
    ''' Product tables; "21" is also in the system list and "2C" is also in the accounting list, so
    ''' one entry can belong to more than one category.
    ''' </summary>
    Private ReadOnly mColProductConfigTables As List(Of TableMap.Entry) =
        ({"21", "63", "22", "G1", "6V", "8C", "29", "2D", "2C", "26", "6P", "6Q"}.
            Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap.Item(x))).ToList

    ''' <summary>
    ''' Accounting tables; an ID missing from TableMap is skipped, so the list can be shorter than
    ''' the literal array.
    ''' </summary>
    Private ReadOnly mColAccountingConfigTables As List(Of TableMap.Entry) =
        ({"24", "61", "6C", "67", "66", "2C", "G2", "6B"}.
            Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap.Item(x))).ToList

    ''' <summary>
    ''' CMS tables; "9S" is also a row-set key below, with "7Q" as its dependent.
    ''' </summary>
    Private ReadOnly mColCMSConfigTables As List(Of TableMap.Entry) =
        {"9S", "9R"}.
            Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap.Item(x)).ToList

    Private ReadOnly mColSettingsConfigTables As List(Of TableMap.Entry) =
        {"93"}.
            Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap.Item(x)).ToList

    Private ReadOnly mColi18nConfigTables As List(Of TableMap.Entry) =
        {"46"}.
            Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap.Item(x)).ToList

    ''' <summary>
    ''' Plain ID strings, not TableMap entries, so these are not filtered against TableMap; "A2"
    ''' appears here but is not in the system list.
    ''' </summary>
    Private ReadOnly mColProductionReadOnlyConfigTables As List(Of String) = New List(Of String) From {"62", "91", "B1", "A0", "33", "59", "9H", "A2"}
    ''' <summary>
    ''' Row-set tables with their dependent tables, resolved once when the module is initialised,
    ''' through ConvertDictionaryTableIDToTableEntry.
    ''' </summary>
    Private ReadOnly mcolRowSetConfigTables As Dictionary(Of TableMap.Entry, TableMap.Entry()) = ConvertDictionaryTableIDToTableEntry(New Dictionary(Of String, String()) From {
        {"63", Nothing},
        {"22", Nothing},
        {"61", Nothing},
        {"G1", {"G2"}},
        {"6V", Nothing},
        {"6C", {"6D", "6B"}},
        {"8C", Nothing},
        {"29", Nothing},
        {"2D", Nothing},
        {"67", Nothing},
        {"66", Nothing},
        {"08", Nothing},
        {"2C", Nothing},
        {"9S", {"7Q"}},
        {"26", Nothing},
        {"G2", Nothing},
        {"6P", {"6Q", "G2"}},
        {"6B", Nothing}
    })

    ''' <summary>
    ''' Resolves each key and each dependent ID through TableMap, skipping any that are missing. A
    ''' key with Nothing keeps Nothing. A listed group keeps only the dependents that resolve, so it
    ''' can end up an empty array. Example: {"6C", {"6D", "6B"}} with "6D" unknown gives 6C → [6B].
    ''' </summary>
    Private Function ConvertDictionaryTableIDToTableEntry(mcolRowSetConfigTableIDs As Dictionary(Of String, String())) As Dictionary(Of TableMap.Entry, TableMap.Entry())
        Dim ret As New Dictionary(Of TableMap.Entry, TableMap.Entry())
        For Each vtKvp In mcolRowSetConfigTableIDs
            ' A key missing from TableMap drops the whole pair, dependents included.
            If TableMap.ContainsKey(vtKvp.Key) Then
                Dim lstTableVal As List(Of TableMap.Entry) = Nothing
                If vtKvp.Value IsNot Nothing Then
                    lstTableVal = New List(Of TableMap.Entry)
                    For Each vtGK As String In vtKvp.Value
                        If TableMap.ContainsKey(vtGK) Then
                            lstTableVal.Add(TableMap(vtGK))
                        End If
                    Next
                End If
                ' The ?. operator keeps Nothing as Nothing instead of turning it into an empty
                ' array. Callers can therefore tell "no dependents declared" from "none resolved".
                ret.Add(TableMap(vtKvp.Key), lstTableVal?.ToArray)
            End If
        Next
        Return ret
    End Function

    Private mbOldEventTypeTablesAdded As Boolean = False
    ''' <summary>
    ''' Guards the one-time additions in TablePathMapping.
    ''' </summary>
    Private mbTablePathMappingInitialized As Boolean = False

    ''' <summary>
    ''' Several tables share one path: PR and TF both use the product base path, and SR and IN both
    ''' use "ixberen/language". These paths have no trailing slash, unlike the base path
    ''' constants.
    ''' </summary>
    Private ReadOnly mcolTablePathMapping As New Dictionary(Of TableMap.Entry, String) From {
        {xtbl.AT.Table, "ixberen/code"},
        {xtbl.RE.Table, "ixberen/report"},
        {xtbl.RG.Table, "ixberen/report/group"},
        {xtbl.CF.Table, "ixberen/form"},
        {xtbl.PZ.Table, "ixberen/process"},
        {xtbl.PT.Table, "ixberen/prov"},
        {xtbl.KT.Table, "ixberen/provcost"},
        {xtbl.WS.Table, "web/scripts"},
        {xtbl.LG.Table, LookupBasePath},
        {xtbl.SR.Table, "ixberen/language"},
        {xtbl.SK.Table, "ixberen/config/state/customer"},
        {xtbl.BS.Table, "ixberen/config/state/carer"},
        {xtbl.IT.Table, "ixberen/config/state/prospect"},
        {xtbl.UA.Table, "ixberen/config/type/transfer"},
        {xtbl.HA.Table, "ixberen/config/type/hint"},
        {xtbl.CY.Table, "ixberen/config/type/case"},
        {xtbl.PC.Table, "ixberen/config/type/property"},
        {xtbl.AM.Table, "ixberen/config/address/pattern"},
        {xtbl.TA.Table, "ixberen/config/address/type"},
        {xtbl.BJ.Table, "ixberen/config/batchjob"},
        {xtbl.CU.Table, "ixberen/config/" & xtbl.CU.Table.Entity},
        {xtbl.GS.Table, "ixberen/" & xtbl.GS.Table.Entity},
        {xtbl.AF.Table, "ixberen/" & xtbl.AF.Table.Entity},
        {xtbl.CS.Table, "ixberen/" & xtbl.CS.Table.Entity},
        {xtbl.LD.Table, "ixberen/" & xtbl.LD.Table.Entity},
        {xtbl.MR.Table, "ixberen/" & xtbl.MR.Table.Entity},
        {xtbl.PR.Table, ProductConfigurationBasePath},
        {xtbl.MN.Table, AccountingConfigurationBasePath},
        {xtbl.TF.Table, ProductConfigurationBasePath},
        {xtbl.IN.Table, "ixberen/language"},
        {xtbl.DT.Table, "ixberen/config/" & xtbl.DT.Table.Entity},
        {xtbl.NR.Table, "ixberen/config/" & xtbl.NR.Table.Entity},
        {xtbl.US.Table, "ixberen/config/usergroup"},
        {xtbl.PK.Table, "ixberen/config/" & xtbl.PK.Table.Entity}
    }

    ''' <summary>
    ''' True only when license data exists and both the configuration API URL and the API key are
    ''' non-empty.
    ''' </summary>
    Friend ReadOnly Property IsAvailable As Boolean
        Get
            Dim oLicenseData As mdLicense.LicenseDataClient = GetLicenseData()
            If oLicenseData Is Nothing Then
                Return False
            ElseIf IsEmpty(oLicenseData.ConfigurationApiUrl) OrElse IsEmpty(oLicenseData.ConfigurationApiKey) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' On the first read, merges the ConfigurationExcludeFields setting into the defaults. The
    ''' setting is split on comma, space and semicolon, with empty parts dropped. Union removes
    ''' duplicates, so "9D802; X1" adds only "X1". A handler is registered once for "Settings"
    ''' notifications and rebuilds the array from its own literal list plus the current setting.
    ''' </summary>
    Friend ReadOnly Property ExcludeFields As String()
        Get
            If Not mbExcludeFieldsInitialized Then
                marrExcludeFields = marrExcludeFields.Union(Settings.DBProps.ConfigurationExcludeFields.Value.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)).ToArray
                ' Replaces the whole array instead of adding to it, so fields removed from the
                ' setting disappear after a settings notification.
                clNotificationBroker.Register("Settings", Sub()
                                                              marrExcludeFields = {"9D802", "9D804", "9D805", "9D806", "90810", "90811", "7Q803", "G266P", "B0620", "8C6P7", "2G698", "616B2", "A1698", "29650"}
                                                              marrExcludeFields = marrExcludeFields.Union(Settings.DBProps.ConfigurationExcludeFields.Value.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)).ToArray
                                                          End Sub)
            End If
            ' Runs on every read, but it matters only after the first one.
            mbExcludeFieldsInitialized = True
            Return marrExcludeFields
        End Get
    End Property

    ''' <summary>
    ''' On the first read, adds the entries for tables that exist only when their TableMap ID is
    ''' present. The flag is essential, because Dictionary.Add throws on a duplicate key, so running
    ''' these additions twice would fail. The lock keeps two threads from building it at the same
    ''' time. Callers receive the live dictionary, not a copy.
    ''' </summary>
    Friend ReadOnly Property TablePathMapping As Dictionary(Of TableMap.Entry, String)
        Get
            SyncLock mcolTablePathMapping
                If mbTablePathMappingInitialized = False Then
                    ' The path nests the CK entity under the CS entity folder: "ixberen/<CS
                    ' entity>/<CK entity>".
                    If TableMap.ContainsKey("9R") Then mcolTablePathMapping.Add(xtbl.CK.Table, "ixberen/" & xtbl.CS.Table.Entity & "/" & xtbl.CK.Table.Entity)
                    ' Each of these tables that exists is stored under "ixberen/config/" followed
                    ' by its own entity name.
                    For Each strT In {"74", "75", "7B"}
                        If TableMap.ContainsKey(strT) Then mcolTablePathMapping.Add(TableMap(strT), "ixberen/config/" & TableMap(strT).Entity)
                    Next
                    ' The ID checked against TableMap differs from the xtbl name that is added,
                    ' e.g. "Q2" guards MT. Each dalmeRia path is the prefix plus the entity name.
                    If TableMap.ContainsKey("Q2") Then mcolTablePathMapping.Add(xtbl.MT.Table, DalmeRiaBasePath & xtbl.MT.Table.Entity)
                    If TableMap.ContainsKey("P0") Then mcolTablePathMapping.Add(xtbl.PL.Table, DalmeRiaBasePath & xtbl.PL.Table.Entity)
                    If TableMap.ContainsKey("R2") Then mcolTablePathMapping.Add(xtbl.RK.Table, DalmeRiaBasePath & xtbl.RK.Table.Entity)
                    If TableMap.ContainsKey("R3") Then mcolTablePathMapping.Add(xtbl.RN.Table, DalmeRiaBasePath & xtbl.RN.Table.Entity)
                    If TableMap.ContainsKey("R4") Then mcolTablePathMapping.Add(xtbl.RW.Table, DalmeRiaBasePath & xtbl.RW.Table.Entity)
                    If TableMap.ContainsKey("P3") Then mcolTablePathMapping.Add(xtbl.PH.Table, DalmeRiaBasePath & xtbl.PH.Table.Entity)
                    If TableMap.ContainsKey("S2") Then mcolTablePathMapping.Add(xtbl.RP.Table, DalmeRiaBasePath & xtbl.RP.Table.Entity)
                    If TableMap.ContainsKey("H0") Then mcolTablePathMapping.Add(xtbl.MO.Table, DalmeRiaBasePath & xtbl.MO.Table.Entity)
                    mbTablePathMappingInitialized = True
                End If
            End SyncLock
            Return mcolTablePathMapping
        End Get
    End Property
    ''' <summary>
    ''' No trailing slash; the mapping initialiser uses this path for the LG table.
    ''' </summary>
    Public ReadOnly Property LookupBasePath As String
        Get
            Return "ixberen/lookup"
        End Get
    End Property

    ''' <summary>
    ''' Returns the module's array itself, so any change a caller makes to an element changes it for
    ''' all callers.
    ''' </summary>
    Friend ReadOnly Property NonSubRowTables As String()
        Get
            Return marrNonSubRowTables
        End Get
    End Property

    Friend ReadOnly Property NameFields As Dictionary(Of String, String())
        Get
            Return mcolNameFields
        End Get
    End Property

    ''' <summary>
    ''' Built once under a lock. Keys missing from TableMap are skipped, and their dependents are
    ''' filtered with Where. A Nothing value stays Nothing, while a filtered group may become an
    ''' empty array.
    ''' </summary>
    Friend ReadOnly Property ElementConfigTables As Dictionary(Of TableMap.Entry, TableMap.Entry())
        Get
            SyncLock mcolElementConfigTables
                If mcolElementConfigTables.Count = 0 Then
                    For Each vtKvp In mcolElementConfigTableIDs
                        If TableMap.ContainsKey(vtKvp.Key) Then
                            mcolElementConfigTables.Add(TableMap(vtKvp.Key),
                                If(vtKvp.Value Is Nothing, Nothing, vtKvp.Value.Where(Function(x) TableMap.ContainsKey(x)).Select(Function(x) TableMap(x)).ToArray))
                        End If
                    Next
                    ' The fieldmap table is always added with no dependents. This also makes Count
                    ' non-zero after the first build, even if no listed ID resolved, so the loop
                    ' never runs again.
                    mcolElementConfigTables.Add(mdFieldmap.FieldmapTable(), Nothing)
                End If
            End SyncLock
            Return mcolElementConfigTables
        End Get
    End Property

#Region "system wide config table definitions"
    Private ReadOnly mColdalmeRiaConfigTables As New Dictionary(Of TableMap.Entry, TableMap.Entry())

    ''' <summary>
    ''' Friend and mutable: mandator configuration per table entry, readable and writable anywhere
    ''' in the assembly.
    ''' </summary>
    Friend mColMandatorConfigurations As New Dictionary(Of TableMap.Entry, clMandatorConfiguration)

    ''' <summary>
    ''' Element lists per table entry, kept in two dictionaries, one allowed and one not allowed.
    ''' </summary>
    Friend mColAllowedMandatorElements As New Dictionary(Of TableMap.Entry, List(Of String))

    Friend mColUnAllowedMandatorElements As New Dictionary(Of TableMap.Entry, List(Of String))

#End Region 'ElementConfig
#Region "Variables"
    ''' <summary>
    ''' Keyed by configuration type, then string key to string value.
    ''' </summary>
    Private LastFetch As Dictionary(Of enConfigType, Dictionary(Of String, String)) = New Dictionary(Of enConfigType, Dictionary(Of String, String))
    ''' <summary>
    ''' Three levels deep: configuration type, then two string keys, then a string value.
    ''' </summary>
    Private RepositoryTree As Dictionary(Of enConfigType, Dictionary(Of String, Dictionary(Of String, String))) = New Dictionary(Of enConfigType, Dictionary(Of String, Dictionary(Of String, String)))
    Private nNeededSeconds As Long = 0
    Private bFillTreeCache As Boolean = False

    ''' <summary>
    ''' Row caches, one per source, each keyed by row identifier.
    ''' </summary>
    Private mDictSystemRows As New Dictionary(Of clRowIdentifier, clRowData)
    Private mDictProductRows As New Dictionary(Of clRowIdentifier, clRowData)
    Private mDictAccountingRows As New Dictionary(Of clRowIdentifier, clRowData)
    Private mDictDataBaseRows As New Dictionary(Of clRowIdentifier, clRowData)
    Private mDictCMSRows As New Dictionary(Of clRowIdentifier, clRowData)
    Private mDictAifRows As New Dictionary(Of clRowIdentifier, clRowData)
    Private mDicti18n As New Dictionary(Of clRowIdentifier, clRowData)
    Private mColDefaultLookupGroups As New List(Of clRowData)
    Private mColDefaultLookupEntries As New List(Of clRowData)
    Private mColConfigIssuers As New List(Of String)
    Private mColConfigProducts As New List(Of String)
    Private mColConfigAccountingMandators As New List(Of String)

    ''' <summary>
    ''' Timestamp of the last update, one per configuration type.
    ''' </summary>
    Private mColLastUpdated As New Dictionary(Of enConfigType, DateTime)

    ''' <summary>
    ''' Ends with an underscore, so it is used as a prefix with a suffix appended to it.
    ''' </summary>
    Private Const Git_Head_Prefix As String = "Config_Management_Last_Fetched_Commit_"

#End Region 'Config Management
End Module
