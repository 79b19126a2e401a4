' Reads the OpenData configuration for one partner from a named web setting and exposes it as
' typed, mostly read-only values. The constructors store the data block, default the export format
' to XML and create a fresh clOpenDataMetaInfo. The partner constructor then calls Init, which
' parses each setting key named by the constants below into private fields. Delimited settings
' accept both commas and semicolons. Until Init has run, the parsed values keep their field
' defaults, and OpendataOwner and SettingName return an empty string.
Imports System.ComponentModel

Public Class clOpenDataSettings
  ''' <summary>
  ''' Keys passed to GetSetting and ContainsKey in Init; changing a constant's string changes which
  ''' stored setting is read, while the constant names themselves can change freely.
  ''' </summary>
  Public Const OPENDATA_PASSWORD As String = "password"
  Public Const OPENDATA_USER As String = "user"
  Public Const OPENDATA_WEBSERVERADDRESSS As String = "webServerAddress"
  Public Const OPENDATA_DOCUMENTTYPFILTER As String = "documenttypfilter"
  Public Const OPENDATA_ADDITIONALFIELDS As String = "additionalfields"
  Public Const OPENDATA_XPECTOOPENDATAPARTNER As String = "mimevelOpenDataPartner"
  Public Const OPENDATA_CUSTOMERPATTERN As String = "CounterPatternKunde"
  Public Const OPENDATA_CONTRACTPATTERN As String = "CounterPatternVertrag"
  Public Const OPENDATA_CARERPATTERN As String = "CounterPatternMitarbeiter"
  Public Const OPENDATA_COMPLIANCEENDPOINT As String = "ComplianceEndPoint"
  Public Const OPENDATA_DUMMYAFFILIATE As String = "DummyVermittlerID"
  Public Const OPENDATA_KEEPMAINIDS As String = "KeepMainIDs"
  Public Const OPENDATA_PRODUCTALIASSE As String = "ProduktAliasse"
  Public Const OPENDATA_WITHOUTBANKACCOUNTS As String = "ohneKontoVerbindungen"
  Public Const OPENDATA_ONLYCONTRACTBANKACCOUNTS As String = "nurVertragsKontodaten"
  Public Const OPENDATA_SUBMITSUBPERSONS As String = "RollenUebertragen"
  Public Const OPENDATA_AUTHMETHOD As String = "AuthMethod"
  Public Const OPENDATA_EXCLUDEFIELDS As String = "ExcludeFields"
  Public Const OPENDATA_EXPORTWALLETS As String = "ExportWallets"
  Public Const OPENDATA_IMPORTALLADDITIONALFIELDS As String = "ImportAllAdditionalFields"
  Public Const OPENDATA_SKIPREFERENCECHECK As String = "SkipReferenceCheck"
  Public Const OPENDATA_ALLOWEDEXTENSIONS As String = "AllowedExtensions"
  Public Const OPENDATA_EXPROTFORMAT As String = "ExportFormat"
  Public Const OPENDATA_CUSTOMFIELDS As String = "fieldmappingCustomFields"
  Public Const OPENDATA_CUSTOMFIELDS_FRONTDESK As String = "fieldmappingCustomFieldsFrontdesk"
  Public Const OPENDATA_CUSTOMOBJECTS As String = "CustomObjects"
  Public Const OPENDATA_ADDITIONAL_ROLES_FOR_EXPORT As String = "AdditionalRolesForExport"
  Public Const OPENDATA_OWNER As String = "OpenData-Owner"
  Public Const OPENDATA_ADDRESS_DETAIL_USAGE As String = "addressDetailUsage"
  Public Const OPENDATA_EXPORT_PORTAL_LOGIN_CREDENTIALS As String = "ExportPortalLoginCredentials"
  Public Const OPENDATA_IMPORT_PORTAL_LOGIN_CREDENTIALS As String = "ImportPortalLoginCredentials"
  ''' <summary>
  ''' The ExportFormat setting stores this as its integer value, so 0 selects XML and 1 selects
  ''' JSON; the Description attributes carry the display text.
  ''' </summary>
  Public Enum enOpendataExportFormat
    <Description("XML")> XML = 0
    <Description("JSON")> JSON = 1
  End Enum

  Private mSettings As clSettings.clWebSetting
  Private mstrWebServerAddress As String
  Private mstrUser As String
  Private mstrPassword As String
  Private marrAdditionalFields As String()
  ''' <summary>
  ''' Init replaces each mapping with the result of clCustomFieldMapping.FromText when its setting
  ''' has text, otherwise with a new empty instance.
  ''' </summary>
  Private mCustomFieldMapping As clCustomFieldMapping = New clCustomFieldMapping
  Private mCustomFieldMappingFrontdesk As clCustomFieldMapping = New clCustomFieldMapping
  ''' <summary>
  ''' Filled only by Init and returned live by their properties, so changes made by callers affect
  ''' this instance.
  ''' </summary>
  Private mdictCustomObjects As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
  Private mdictProductExportAliases As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
  Private mcolAllowedDocuments As New Generic.List(Of String)
  Private mbFillSubData As Boolean = False
  Private mstrDummyCarerKey As String = ""
  Private mstrCustomerPattern As String = ""
  Private mstrContractPattern As String = ""
  Private mstrCarerPattern As String = ""
  Private marrExcludeFields As String() = {}
  Private mbWithOutBankAccounts As Boolean = False
  Private mbOnlyContractBankAccounts As Boolean = False
  Private mbKeepMainIDs As Boolean = False
  Private mbMimevelOpenDataPartner As Boolean = False
  Private mbSubmitSubPersons As Boolean = False
  Private mbExportWallets As Boolean = False
  ''' <summary>
  ''' These hold the inverse of their settings: ImportAllAdditionalFields=true clears
  ''' mbImportAdditionalFieldsOnly and SkipReferenceCheck=true clears mbCheckReferences; the True
  ''' defaults also apply when Init is never called.
  ''' </summary>
  Private mbImportAdditionalFieldsOnly As Boolean = True
  Private mbCheckReferences As Boolean = True
  Private mstrOpenDataOwner As String = ""
  Private mstrComplianceEndPoint As String = ""
  Private mcolAdditionalRolesForExport As New Generic.List(Of String)
  ''' <summary>
  ''' -1 marks that no address detail usage is configured; Init also falls back to -1 when the
  ''' setting does not parse as an integer.
  ''' </summary>
  Private mnAdditonalAddressUsage As Integer = -1
  Private mbImportPortalLoginCredentials As Boolean = False
  Private mbExportPortalLoginCredentials As Boolean = False

  ''' <summary>
  ''' Built-in extension list that the AllowedExtensions setting edits in Init: plain entries are
  ''' added, entries prefixed with '-' are removed, and all are compared in lower case without a
  ''' leading dot.
  ''' </summary>
  Private mcolAllowedFileExtensions As New Generic.List(Of String) From {"pdf", "rtf", "docx", "xlsx", "jpeg", "jpg", "png", "tif", "tiff", "eml", "xml"}

  ''' <summary>
  ''' Runs the data-block constructor first so the defaults exist, then loads the web setting looked
  ''' up with "OpenData" and the partner name; Init throws if that lookup yields Nothing.
  ''' </summary>
  Public Sub New(oDataBlock As clDataBlock, strPartner As String)
    Me.New(oDataBlock)
    Init(clSettings.clWebSettings.GetWebSetting("OpenData", strPartner))
  End Sub

  ''' <summary>
  ''' Leaves mSettings unset, so an instance built this way keeps every field default until Init is
  ''' called from within the assembly, and AdditionalFields stays Nothing.
  ''' </summary>
  Public Sub New(oDataBlock As clDataBlock)
    mDataBlock = oDataBlock
    Me.ExportFormat = enOpendataExportFormat.XML
    Me.MetaInfo = New clOpenDataMetaInfo
  End Sub

  ''' <summary>
  ''' Parses every OpenData key from oSettings into the fields. Collections are appended to rather
  ''' than cleared, so a second call on the same instance adds entries again and repeats each
  ''' product alias, which then raises the duplicate-product error.
  ''' </summary>
  Friend Sub Init(oSettings As clSettings.clWebSetting)
    If (oSettings Is Nothing) Then
      ' A missing web setting is rejected before any field is assigned.
      Throw New mimevel.common.Exceptions.MimevelException(mdGlobals._T("", Nothing))
    End If

    mSettings = oSettings
    ' ProduktAliasse holds Product=Alias pairs separated by ',' or ';'; for example "A=X;B=Y"
    ' gives the keys A and B. The key is the text before the first '=', and each key may appear
    ' only once.
    Dim strProductAliasse As String = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_PRODUCTALIASSE))
    Dim strAdditionalRolesForExport As String
    If mdTools.IsNotEmpty(strProductAliasse) Then
      Dim arrPairs = strProductAliasse.Split({",", ";"}, StringSplitOptions.None)
      For Each strPair In arrPairs
        ' IndexOf returns -1 for a pair without '=' and Substring then throws, so every pair,
        ' including an empty one left by a trailing separator, must contain '='.
        Dim strProduct As String = strPair.Substring(0, strPair.IndexOf("="c))
        If mdictProductExportAliases.ContainsKey(strProduct) Then
          Throw New mdEService.clOpenDataException(mdGlobals._TF("Produkt {0} wurde zweimal in den Aliasen definiert.", New Object() {strProduct}))
        End If

        mdictProductExportAliases.Add(strProduct, strPair.SubstringAfter("="c))
      Next
    End If

    Dim strDocumentTyps = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_DOCUMENTTYPFILTER))
    If mdTools.IsNotEmpty(strDocumentTyps) Then
      ' Empty entries are kept, so "a;;b" yields three allowed document types, one of them empty.
      mcolAllowedDocuments.AddRange(strDocumentTyps.Split({",", ";"}, StringSplitOptions.None))
    End If

    mstrWebServerAddress = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_WEBSERVERADDRESSS))
    mstrUser = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_USER))
    mstrPassword = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_PASSWORD))
    mbWithOutBankAccounts = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_WITHOUTBANKACCOUNTS))
    mbOnlyContractBankAccounts = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_ONLYCONTRACTBANKACCOUNTS))
    mbKeepMainIDs = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_KEEPMAINIDS))
    mbMimevelOpenDataPartner = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_XPECTOOPENDATAPARTNER))
    mbSubmitSubPersons = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_SUBMITSUBPERSONS))
    mbExportWallets = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_EXPORTWALLETS))
    mbImportAdditionalFieldsOnly = Not mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_IMPORTALLADDITIONALFIELDS))
    mbCheckReferences = Not mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_SKIPREFERENCECHECK))
    ' The portal login flags are read only when their key exists; an absent key gives True,
    ' whereas a key that is present with a false value gives False.
    If mSettings.GetSettingHashMap.ContainsKey(OPENDATA_IMPORT_PORTAL_LOGIN_CREDENTIALS) Then
      mbImportPortalLoginCredentials = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_IMPORT_PORTAL_LOGIN_CREDENTIALS))
    Else
      mbImportPortalLoginCredentials = True ' Importieren nicht abwählen ist sicherer
    End If
    If mSettings.GetSettingHashMap.ContainsKey(OPENDATA_EXPORT_PORTAL_LOGIN_CREDENTIALS) Then
      mbExportPortalLoginCredentials = mdTypes.MakeBool(mSettings.GetSetting(OPENDATA_EXPORT_PORTAL_LOGIN_CREDENTIALS))
    Else
      mbExportPortalLoginCredentials = True 'Exportieren nicht abwählen verhindert Änderungen im Portal
    End If

    mstrDummyCarerKey = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_DUMMYAFFILIATE))
    mstrCustomerPattern = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_CUSTOMERPATTERN))
    mstrContractPattern = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_CONTRACTPATTERN))
    mstrCarerPattern = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_CARERPATTERN))
    mstrComplianceEndPoint = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_COMPLIANCEENDPOINT))
    ' Split with None keeps empty entries; for example "x,,y" gives three elements, the middle one
    ' empty. ExcludeFields below is split the same way.
    marrAdditionalFields = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_ADDITIONALFIELDS)).Split({",", ";"}, StringSplitOptions.None)
    ' The owner defaults to the web setting's name and is replaced only by a non-empty
    ' OpenData-Owner value.
    mstrOpenDataOwner = oSettings.Name
    If mdTools.IsNotEmpty(mdTypes.MakeText(mSettings.GetSetting(OPENDATA_OWNER))) Then
      mstrOpenDataOwner = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_OWNER))
    End If
    marrExcludeFields = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_EXCLUDEFIELDS)).Split({",", ";"}, StringSplitOptions.None)

    ' RemoveEmptyEntries drops blanks here, unlike the other lists. Each entry is lower-cased,
    ' then a leading '-' and after that a leading '.' are stripped; for example "-.TIF,.Heic"
    ' removes "tif" and adds "heic".
    Dim arrAllowedExtensions = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_ALLOWEDEXTENSIONS)).Split({",", ";"}, StringSplitOptions.RemoveEmptyEntries)
    For Each strExtension In arrAllowedExtensions
      strExtension = strExtension.ToLower
      Dim bDelete As Boolean = False
      If strExtension.StartsWith("-"c) Then
        bDelete = True
        strExtension = strExtension.Substring(1)
      End If
      ' Because this is checked after the '-' test, "-.pdf" removes pdf, but ".-pdf" becomes the
      ' extension "-pdf" and is added.
      If strExtension.StartsWith("."c) Then
        strExtension = strExtension.Substring(1)
      End If
      ' List.Remove deletes only the first matching entry and does nothing when the entry is
      ' absent; Add does not check for duplicates, so listing a built-in extension adds it a
      ' second time.
      If bDelete Then
        mcolAllowedFileExtensions.Remove(strExtension)
      Else
        mcolAllowedFileExtensions.Add(strExtension)
      End If
    Next

    ' The setting must hold the enum's integer as text, such as "1" for JSON; non-numeric text
    ' makes the conversion to Integer throw InvalidCastException.
    Dim strExportFormat As String = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_EXPROTFORMAT))
    If mdTools.IsNotEmpty(strExportFormat) Then
      Me.ExportFormat = CType(CType(strExportFormat, Integer), enOpendataExportFormat)
    End If

    ' Each mapping is rebuilt from its own setting, replacing the instance created with the field.
    Dim customFieldMapping As String = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_CUSTOMFIELDS))
    If mdTools.IsNotEmpty(customFieldMapping) Then
      mCustomFieldMapping = clCustomFieldMapping.FromText(customFieldMapping)
    Else
      mCustomFieldMapping = New clCustomFieldMapping
    End If

    Dim customFieldMappingFrontdesk As String = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_CUSTOMFIELDS_FRONTDESK))
    If mdTools.IsNotEmpty(customFieldMappingFrontdesk) Then
      mCustomFieldMappingFrontdesk = clCustomFieldMapping.FromText(customFieldMappingFrontdesk)
    Else
      mCustomFieldMappingFrontdesk = New clCustomFieldMapping
    End If

    Dim customObjects As String = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_CUSTOMOBJECTS))
    If mdTools.IsNotEmpty(customObjects) Then
      ' Entries are trimmed and kept only when they are exactly five characters and contain '~'.
      ' The first piece of the split becomes the key and the second piece the value, so "ab~cd"
      ' maps ab to cd. Other entries are skipped silently, and a repeated key makes Dictionary.Add
      ' throw.
      For Each value As String In customObjects.Split({",", ";"}, StringSplitOptions.None)
        value = value.Trim
        If value.Contains("~") AndAlso value.Length = 5 Then
          mdictCustomObjects.Add(value.Split("~"c)(0), value.Split("~"c)(1))
        End If
      Next
    End If
    strAdditionalRolesForExport = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_ADDITIONAL_ROLES_FOR_EXPORT))
    If mdTools.IsNotEmpty(strAdditionalRolesForExport) Then
      ' Appended with empty entries kept, like the document type filter.
      mcolAdditionalRolesForExport.AddRange(strAdditionalRolesForExport.Split({",", ";"}, StringSplitOptions.None))
    End If
    Dim strAdditonalAdressUsage As String = mdTypes.MakeText(mSettings.GetSetting(OPENDATA_ADDRESS_DETAIL_USAGE))
    If mdTools.IsNotEmpty(strAdditonalAdressUsage) Then
      ' Int32.Parse throws on non-numeric or out-of-range text; the catch maps any such failure to
      ' -1, the same value as an unset setting.
      Try
        mnAdditonalAddressUsage = Int32.Parse(strAdditonalAdressUsage)
      Catch ex As Exception
        mnAdditonalAddressUsage = -1
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Returns the stored array itself, so callers share it; it is Nothing until Init runs.
  ''' </summary>
  Public ReadOnly Property AdditionalFields As String()
    Get
      Return marrAdditionalFields
    End Get
  End Property

  ''' <summary>
  ''' ToArray returns a fresh copy on each call, so callers cannot alter the configured list; the
  ''' Nothing check returns an empty array if the field has been cleared. AllowedFileExtensions and
  ''' AdditionalRolesForExport below work the same way.
  ''' </summary>
  Public ReadOnly Property AllowedDocuments As String()
    Get
      If mcolAllowedDocuments Is Nothing Then
        mcolAllowedDocuments = New Generic.List(Of String)
      End If
      Return mcolAllowedDocuments.ToArray()
    End Get
  End Property

  Public ReadOnly Property AllowedFileExtensions As String()
    Get
      If mcolAllowedFileExtensions Is Nothing Then
        mcolAllowedFileExtensions = New Generic.List(Of String)
      End If
      Return mcolAllowedFileExtensions.ToArray()
    End Get
  End Property

  Public ReadOnly Property AdditionalRolesForExport As String()
    Get
      If mcolAdditionalRolesForExport Is Nothing Then
        mcolAdditionalRolesForExport = New Generic.List(Of String)
      End If
      Return mcolAdditionalRolesForExport.ToArray()
    End Get
  End Property
  ''' <summary>
  ''' -1 when the setting is unset or unparsable, otherwise the configured integer.
  ''' </summary>
  Public ReadOnly Property AdditonalAddressUsage As Integer
    Get
      Return mnAdditonalAddressUsage
    End Get
  End Property

  Public ReadOnly Property CheckReferences As Boolean
    Get
      Return mbCheckReferences
    End Get
  End Property

  ''' <summary>
  ''' Depends only on the global software value, not on the loaded web setting, so it gives the same
  ''' answer before and after Init.
  ''' </summary>
  Public ReadOnly Property CheckProductForImport As Boolean
    Get
      Return (mdGlobals.Software = mdFieldmap.enSoftware.enMimevelLive)
    End Get
  End Property

  Public ReadOnly Property CarerPattern As String
    Get
      Return mstrCarerPattern
    End Get
  End Property

  Public ReadOnly Property ContractPattern As String
    Get
      Return mstrContractPattern
    End Get
  End Property

  Public ReadOnly Property CustomerPattern As String
    Get
      Return mstrCustomerPattern
    End Get
  End Property

  Public ReadOnly Property ComplianceEndpoint As String
    Get
      Return mstrComplianceEndPoint
    End Get
  End Property

  Public ReadOnly Property CustomFieldMapping As clCustomFieldMapping
    Get
      Return mCustomFieldMapping
    End Get
  End Property

  Public ReadOnly Property CustomFieldMappingFrontdesk As clCustomFieldMapping
    Get
      Return mCustomFieldMappingFrontdesk
    End Get
  End Property

  Public ReadOnly Property CustomObjects As Generic.Dictionary(Of String, String)
    Get
      Return mdictCustomObjects
    End Get
  End Property

  Public ReadOnly Property DummyCarerKey As String
    Get
      Return mstrDummyCarerKey
    End Get
  End Property

  ''' <summary>
  ''' Unlike the list-backed properties, this returns the stored array rather than a copy; the
  ''' Nothing check substitutes an empty array.
  ''' </summary>
  Public ReadOnly Property ExcludeFields As String()
    Get
      If marrExcludeFields Is Nothing Then
        marrExcludeFields = {}
      End If
      Return marrExcludeFields
    End Get
  End Property

  Public ReadOnly Property KeepMainIDs As Boolean
    Get
      Return mbKeepMainIDs
    End Get
  End Property

  ''' <summary>
  ''' The constructor sets this to XML, and Init overwrites it only when the ExportFormat setting is
  ''' non-empty; callers may also set it directly.
  ''' </summary>
  Public Property ExportFormat As enOpendataExportFormat

  Public ReadOnly Property SubmitSubpersons As Boolean
    Get
      Return mbSubmitSubPersons
    End Get
  End Property

  Public ReadOnly Property ExportWallets As Boolean
    Get
      Return mbExportWallets
    End Get
  End Property

  ''' <summary>
  ''' Init does not touch this flag, and it stays False unless a caller sets it;
  ''' UseCurrentDateAsModifiedDate below behaves the same way.
  ''' </summary>
  Public Property ForceImport As Boolean

  ''' <summary>
  ''' The check is on mSettings rather than on the owner value, so this returns an empty string
  ''' whenever Init has not run.
  ''' </summary>
  Public ReadOnly Property OpendataOwner As String
    Get
      If mSettings IsNot Nothing Then
        Return mstrOpenDataOwner
      Else
        Return ""
      End If
    End Get
  End Property

  Public ReadOnly Property SettingName As String
    Get
      If mSettings IsNot Nothing Then
        Return mSettings.Name
      Else
        Return ""
      End If
    End Get
  End Property

  Public Property UseCurrentDateAsModifiedDate As Boolean

  ''' <summary>
  ''' Assigned once by the data-block constructor and exposed read-only.
  ''' </summary>
  Private mDataBlock As clDataBlock = Nothing
  Public ReadOnly Property DataBlock As clDataBlock
    Get
      Return mDataBlock
    End Get
  End Property

  ''' <summary>
  ''' Defaults to False and is not read from any setting; only callers change it.
  ''' </summary>
  Public Property FillSubData As Boolean
    Get
      Return mbFillSubData
    End Get
    Set(value As Boolean)
      mbFillSubData = value
    End Set
  End Property

  Public ReadOnly Property ImportAdditionalFieldsOnly As Boolean
    Get
      Return mbImportAdditionalFieldsOnly
    End Get
  End Property

  Public ReadOnly Property OnlyContractBankAccounts As Boolean
    Get
      Return mbOnlyContractBankAccounts
    End Get
  End Property

  Public ReadOnly Property ExportPortalLoginCredentials As Boolean
    Get
      Return mbExportPortalLoginCredentials
    End Get
  End Property

  Public ReadOnly Property ImportPortalLoginCredentials As Boolean
    Get
      Return mbImportPortalLoginCredentials
    End Get
  End Property


  ''' <summary>
  ''' Live dictionary of product-to-alias pairs parsed by Init; it is empty when ProduktAliasse is
  ''' unset.
  ''' </summary>
  Public ReadOnly Property ProductExportAliases As Generic.Dictionary(Of String, String)
    Get
      Return mdictProductExportAliases
    End Get
  End Property

  Public ReadOnly Property WithOutBankAccounts As Boolean
    Get
      Return mbWithOutBankAccounts
    End Get
  End Property

  Public ReadOnly Property MimevelOpendataPartner As Boolean
    Get
      Return mbMimevelOpenDataPartner
    End Get
  End Property

  Public ReadOnly Property WebServerAddress As String
    Get
      Return mstrWebServerAddress
    End Get
  End Property

  Public ReadOnly Property User As String
    Get
      Return mstrUser
    End Get
  End Property

  Public ReadOnly Property Password As String
    Get
      Return mstrPassword
    End Get
  End Property

  ''' <summary>
  ''' The constructor creates a new instance, so each settings object starts with its own empty meta
  ''' info; the property is writable, so callers may replace it.
  ''' </summary>
  Public Property MetaInfo As clOpenDataMetaInfo

End Class
