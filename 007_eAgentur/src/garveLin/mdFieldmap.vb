' Defines the table names, column names, field-ID parts and column types for the fieldmap and
' user-parameter tables, plus SQL expressions that recompute stored maximum and aggregate values.
' It also reads the field definitions from the embedded FieldMap.xml. GetFieldmapXmlStream opens
' the resource, and GetFMEntries or GetFMEntries2 parse it as Windows-1252 text.
' DefaultFieldmapEntryRow caches the parsed document and turns one Field element into a row ready
' for insertion, and IsPossibleNewDefaultField builds on that row. The read-only properties pass
' through names supplied by DBLayer. The dictionaries at the end map product-type IDs and
' accounting field IDs to target field IDs.
Imports eAgentur
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Global.garveLin
Partial Public Module mdFieldmap

#Region "Konstanten"
    Public Const MAX_SIZE_OWNER_FIELD As Integer = 50

    ''' <summary>
    ''' Archive types are stored as German display strings, so any comparison against stored data
    ''' depends on these exact spellings, including the umlaut in Archive_Change_Type.
    ''' </summary>
    Public Const Archive_Type = "Bericht"
    Public Const Archive_Type_DMS = "DMS"
    Public Const Archive_Type_EMAIL = "E-Mail"
    Public Const Archive_Type_INBOXMESSAGE = "Portalnachricht"
    Public Const Lookup_Type_DMS = "DMSTyp"
    ''' <summary>
    ''' The database version is a string, not a number, so it must be compared as text.
    ''' </summary>
    Public Const enDBVersion = "2"
    Public Const Archive_Change_Type = "Änderung"

    Public Const FM_History_FieldName = "ValidUntil"
    Public Const FM_History_ChangeUser = "ChangedBy"
    Public Const FM_History_Prefix = "History_"

    ' Tabellen- und Feld-Namens-Konstanten für das Fieldmapping und die Benutzereinstellungen.
    Public Const enFM_tName = "Config_FL_Fieldmap"
    ''' <summary>
    ''' Column names of the Config_FL_Fieldmap table. Each one has a matching column-type field of
    ''' the same name with "_Type" added in the clFMEntry region below.
    ''' </summary>
    Public Const enFM_tFM_FieldID = "FL_FieldID"
    Public Const enFM_tFM_Owner = "FL_Owner"
    Public Const enFM_tFM_TableID = "FL_TableID"
    Public Const enFM_tFM_FieldType = "FL_FieldType"
    Public Const enFM_tFM_FieldFormat = "FL_Format"
    Public Const enFM_tFM_FriendlyName = "FL_FriendlyName"
    Public Const enFM_tFM_TableName = "FL_TableName"
    Public Const enFM_tFM_RealFieldName = "FL_FieldName"
    Public Const enFM_tFM_Parameters = "FL_Parameters"
    Public Const enFM_tFM_Group = "FL_Group"
    Public Const enFM_tFM_Deprecated = "FL_Deprecated"
    Public Const enFM_tFM_Changed = "FL_Changed"
    Public Const enFM_tFM_ReplicationDate = "FL_ReplicationDate"
    Public Const enFM_tFM_Modified = "FL_Modified"
    Public Const enFM_tFM_ModifiedBy = "FL_ModifiedBy"
    Public Const enFM_tFM_ConfigHash = "FL_ConfigHash"
    Public Const enFM_tFM_ConfigPath = "FL_ConfigPath"

    ''' <summary>
    ''' These column types are true constants, whereas the fieldmap column types further down are
    ''' Public fields that any code can reassign at run time.
    ''' </summary>
    Public Const enPM_tPM_FID_Key_Type = enFieldType.enString
    Public Const enPM_tPM_FID_Value_Type = enFieldType.enMemo
    Public Const enPM_tPM_FID_Category_Type = enFieldType.enString
    Public Const enPM_tPM_FID_Owner_Type = enFieldType.enString
    Public Const enPM_tPM_FID_Changed_Type = enFieldType.enBool

    Public Const enUP_tName = "Config_UP_UserParameters"
    Public Const enUP_tUP_FID_ID = "UP_ID"
    Public Const enUP_tUP_FID_Key = "UP_Key"
    Public Const enUP_tUP_FID_User = "UP_Username"
    Public Const enUP_tUP_FID_Value = "UP_Value"
    Public Const enUP_tUP_FID_Owner = "UP_Owner"
    Public Const enUP_tUP_FID_Changed = "UP_Changed"

    ''' <summary>
    ''' Two-character table ID of the fieldmap itself. DefaultFieldmapEntryRow uses it as the key
    ''' into mdGlobals.TableMap.
    ''' </summary>
    Public Const enTID_FieldMap = "00"

    ''' <summary>
    ''' Three-character postfixes. Field IDs handled below are five characters whose first two are
    ''' read as the table part (Substring(0, 2)), and these postfixes have the length of the
    ''' remaining three positions.
    ''' </summary>
    Public Const enPostfixFM_ID = "000"
    Public Const enPostfixFM_ID2 = "100"
    Public Const enPostfixFM_ID3 = "200"
    Public Const enPostfixFM_Changed = "900"
    Public Const enPostfixFM_Replicationdate = "901"
    Public Const enPostfixFM_Deleted = "902"
    ''' <summary>
    ''' A plain field name, not a postfix, placed next to the postfix of the same meaning.
    ''' </summary>
    Public Const enFieldName_Deleted = "Deleted"
    Public Const enPostfixFM_Created = "903"
    Public Const enPostfixFM_CreatedBy = "904"
    Public Const enPostfixFM_ReadOnly = "906"
    Public Const enPostfixFM_Modified = "907"
    Public Const enPostfixFM_ModifiedBy = "908"
    Public Const enPostfixFM_ConfigGroup = "909"
    Public Const enPostfixFM_Verified = "910"
    Public Const enPostfixFM_VerifiedBy = "911"
    Public Const enPostfixFM_ExtID = "912"
    Public Const enPostfixFM_HideLog = "913"
    Public Const enPostfixFM_ConfigHash = "914"
    Public Const enPostfixFM_ConfigIgnore = "915"
    Public Const enPostfixFM_Version = "916"
    Public Const enPostfixFM_ConfigPath = "917"
    Public Const enPostfixFM_ACL = "918"
    Public Const enPostfixFM_ConfigIgnoreValue = "919"
    ''' <summary>Owner der Standard-Einträge (System).</summary>
    Public Const OWNER_STANDARD As String = clDataEngine.constSystemOwner
    Public Const enPostfixFM_Search = "930"
    Public Const enPostfixFM_Owner = "999"


    ''' <summary>
    ''' The keys of the accounting dictionaries at the end of this module all begin with this same
    ''' two-character prefix.
    ''' </summary>
    Public Const enTID_Distribution As String = "24"


    '**********************************************************
    '    Konstanten für das Feldmapping
    '**********************************************************
    Public Const KU_Bank = "10017"
    ''' <summary>
    ''' Four consecutive field IDs for bank data, in the order bank, bank code, account number,
    ''' payer. The VT_ and BE_ groups below use the same four roles in the same order.
    ''' </summary>
    Public Const KU_BLZ = "10018"
    Public Const KU_KtoNr = "10019"
    Public Const KU_BZahler = "10020"


    '**********************************************************
    '    Konstanten für die Versicherungsträger
    '**********************************************************
    Public Const VT_Bank = "20802"
    Public Const VT_BLZ = "20803"
    Public Const VT_KtoNr = "20804"
    Public Const VT_BZahler = "20805"


    '**********************************************************
    '    Konstanten für die Bankendaten (NEU)
    '**********************************************************
    Public Const BE_Bank = "50014"
    Public Const BE_BLZ = "50015"
    Public Const BE_KtoNr = "50016"
    Public Const BE_BZahler = "50017"

#End Region

#Region "clFMEntry"

    ''' <summary>
    ''' Column types used for the Config_FL_Fieldmap columns. Changing one here changes the type for
    ''' every later reader, because these are shared mutable fields.
    ''' </summary>
    Public enFM_tFM_FieldID_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_Owner_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_TableID_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_FieldType_Type As enFieldType = enFieldType.enInt
    Public enFM_tFM_FieldFormat_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_FriendlyName_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_TableName_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_RealFieldName_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_Parameters_Type As enFieldType = enFieldType.enMemo
    Public enFM_tFM_Group_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_Deprecated_Type As enFieldType = enFieldType.enBool
    Public enFM_tFM_Changed_Type As enFieldType = enFieldType.enBool
    Public enFM_tFM_ReplicationDate_Type As enFieldType = enFieldType.enTimeStamp
    Public enFM_tFM_Modified_Type As enFieldType = enFieldType.enTimeStamp
    Public enFM_tFM_ModifiedBy_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_ConfigHash_Type As enFieldType = enFieldType.enString
    Public enFM_tFM_ConfigPath_Type As enFieldType = enFieldType.enString

#End Region

#Region "Parameter-Arrays für das Korrigieren von Maximaldaten"
    ''' <summary>
    ''' Parameter zum Korrigieren des Max-Scan-Datums eines VEs. 
    ''' </summary>
    Friend CorrectVEMaxScanDateParameters() As String = {
        "SELECT CASE WHEN IsNull((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'UseCentralEvents'),0) = 0 THEN (SELECT MAX(EV_ScanDatum) FROM crm_EV_EreignisseVertrag WHERE EV_SourceTable = '7D' AND IsNull(EV_Datei, '') != '' AND EV_SourceID = VE_ID AND EV_SourceOwner = VE_Owner) ELSE (SELECT MAX(FI_ScanDate) FROM crm_FI_Files INNER JOIN crm_EE_Events ON EE_ID = FI_EventID AND EE_Owner = FI_Owner WHERE EE_SourceTable = '7D' AND EE_SourceID = VE_ID AND EE_SourceOwner = VE_Owner) END",
        "SELECT MAX(FI_ScanDate) FROM crm_FI_Files INNER JOIN crm_EE_Events ON EE_ID = FI_EventID AND EE_Owner = FI_Owner WHERE EE_SourceTable = '7D' AND EE_SourceID = VE_ID AND EE_SourceOwner = VE_Owner",
        "SELECT Max(EV_ScanDatum) FROM crm_EV_EreignisseVertrag WHERE EV_SourceTable = '7D' AND IsNull(EV_Datei, '') != '' AND EV_SourceID = VE_ID AND EV_SourceOwner = VE_Owner",
        "SELECT CASE WHEN IsNull((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'UseCentralEvents'/*TSQL*/),0) = 0/*TSQL*//*PSQL*/)::boolean,false) = false/*PSQL*/ THEN (SELECT MAX(EV_ScanDatum) FROM crm_EV_EreignisseVertrag WHERE EV_SourceTable = '7D' AND IsNull(EV_Datei, '') != '' AND EV_SourceID = VE_ID AND EV_SourceOwner = VE_Owner) ELSE (SELECT MAX(FI_ScanDate) FROM crm_FI_Files INNER JOIN crm_EE_Events ON EE_ID = FI_EventID AND EE_Owner = FI_Owner WHERE EE_SourceTable = '7D' AND EE_SourceID = VE_ID AND EE_SourceOwner = VE_Owner) END"}

    ''' <summary>
    ''' Parameter zum Korrigieren des DMS-Typs eines Ereignisses. 
    ''' </summary>
    Friend CorrectEEDMSTypeParameters() As String = {
        "(SELECT STRING_AGG(tmp.FI_DMSType, ', ') FROM (SELECT DISTINCT files.FI_DMSType FROM crm_FI_Files files WHERE files.FI_EventID = crm_EE_Events.EE_ID AND files.FI_Owner = crm_EE_Events.EE_Owner AND files.FI_Obsolete = 0) tmp)",
        "(SELECT dbo.StringAgg(tmp.FI_DMSType, ', ') FROM (SELECT DISTINCT files.FI_DMSType FROM crm_FI_Files files WHERE files.FI_EventID = crm_EE_Events.EE_ID AND files.FI_Owner = crm_EE_Events.EE_Owner AND files.FI_Obsolete = 0) tmp)"}
#End Region


#Region "Default-Fieldmaps"
    ''' <summary>
    ''' Finds the Field element whose ID attribute equals strFieldID anywhere in the embedded
    ''' fieldmap, across all groups. It fills a new clRowData for the fieldmap table with fields
    ''' 00800 to 00808 and marks it for adding. If no element matches, it returns an empty clRowData
    ''' with no table or key set, so callers test Empty rather than Nothing. Example: "21002" found
    ''' → 00800 = "21", and 00804 = the RealName of the element's parent.
    ''' </summary>
    Public Function DefaultFieldmapEntryRow(strFieldID As String) As clRowData
        ' Static keeps the parsed document across calls, so the resource is parsed once per
        ' process rather than on every lookup.
        Static xmlFieldmap As XDocument = Nothing
        Dim fieldElement As XElement
        Dim rowData As clRowData


        ' Loading is retried on the next call while the cached document is still Nothing.
        If xmlFieldmap Is Nothing Then xmlFieldmap = GetFMEntries2()

        ' alle Gruppen durchsuchen
        fieldElement = (From x In xmlFieldmap.Descendants("Field") Where x.Attribute("ID").Value = strFieldID).FirstOrDefault

        rowData = New clRowData

        ' An unknown ID gives an empty row rather than an error, so callers such as
        ' IsPossibleNewDefaultField tell known and unknown IDs apart by Empty.
        If fieldElement Is Nothing Then
            Return rowData
        Else
            'clRowData erstellen, wenn vorhanden
            rowData.Table = mdGlobals.TableMap(enTID_FieldMap)
            rowData.Key = strFieldID
            ' Default rows always get this fixed owner, independent of OWNER_STANDARD.
            rowData.Owner = "configuration"

            ' The first two characters of the ID are stored as the table part. Example: "21002"
            ' gives "21".
            rowData.SetFieldData("00800", strFieldID.Substring(0, 2), False)
            ' Missing attributes yield Nothing through the @ axis, so the field data is set to
            ' Nothing rather than failing.
            rowData.SetFieldData("00801", fieldElement.@Type, False)
            rowData.SetFieldData("00802", fieldElement.@Format, False)
            rowData.SetFieldData("00803", fieldElement.@FriendlyName, False)
            ' Unlike the @ lookups, this reads .Value directly, so the parent element must carry a
            ' RealName attribute or a NullReferenceException follows.
            rowData.SetFieldData("00804", fieldElement.Parent.Attribute("RealName").Value, False)
            rowData.SetFieldData("00805", fieldElement.@RealName, False)
            rowData.SetFieldData("00806", fieldElement.@Parameters, False)
            rowData.SetFieldData("00807", fieldElement.@Group, False)
            ' The Deprecated attribute text is turned into a Boolean by MakeBool before it is
            ' stored.
            rowData.SetFieldData("00808", MakeBool(fieldElement.@Deprecated), False)

            ' The row is only prepared, not written, so the caller decides whether to insert it.
            rowData.Status = clRowData.enRowStatus.enPreparedForAdding

            Return rowData
        End If
    End Function


    ''' <summary>
    ''' Returns False when the embedded fieldmap already defines the ID. Otherwise it returns True
    ''' only if the third character is "4" or "8". Example: "21002" is defined → False. An undefined
    ''' "21400" → "4" → True, while an undefined "21500" → False. Substring(2, 1) needs at least
    ''' three characters. The lookup runs twice, and the first call also fills the static cache.
    ''' </summary>
    Public Function IsPossibleNewDefaultField(strFieldID As String) As Boolean
        Return If(DefaultFieldmapEntryRow(strFieldID) IsNot Nothing AndAlso
            Not DefaultFieldmapEntryRow(strFieldID).Empty,
            False,
            strFieldID.Substring(2, 1).IsAnyOf("4", "8"))
    End Function
#End Region

#Region "Datenbankdefinition für die Fieldmap-Einstellung des Benutzers"
    ''' <summary>
    ''' These names come from DBLayer at each access instead of being constants, so they follow
    ''' whichever database layer is active.
    ''' </summary>
    Public ReadOnly Property enPM_tName As String
        Get
            Return DBLayer.dblayer_enPM_tName
        End Get
    End Property

    Public ReadOnly Property enPM_tPM_FID_Key As String
        Get
            Return DBLayer.dblayer_enPM_tPM_FID_Key
        End Get
    End Property

    Public ReadOnly Property enPM_tPM_FID_Value As String
        Get
            Return DBLayer.dblayer_enPM_tPM_FID_Value
        End Get
    End Property

    Public ReadOnly Property enPM_tPM_FID_Category As String
        Get
            Return DBLayer.dblayer_enPM_tPM_FID_Category
        End Get
    End Property

    Public ReadOnly Property enPM_tPM_FID_Owner As String
        Get
            Return DBLayer.dblayer_enPM_tPM_FID_Owner
        End Get
    End Property

    Public ReadOnly Property enPM_tPM_FID_Changed As String
        Get
            Return DBLayer.dblayer_enPM_tPM_FID_Changed
        End Get
    End Property
#End Region

#Region "Fieldmapping. Methoden zum Lesen des FieldMaps."

    ''' <summary>
    ''' <para>Gibt, eingebettet als Ressource, die Datei "FieldMap.xml" als Stream zurück.</para>
    ''' </summary>
    Friend Function GetFieldmapXmlStream() As Stream
        ' GetManifestResourceStream returns Nothing when no resource is embedded under this exact
        ' name. The StreamReader in both callers then throws, and that exception reaches their
        ' Catch.
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Return asm.GetManifestResourceStream("garveLin.FieldMap.xml")
    End Function

    ''' <summary>
    ''' <para>Liefert das eingebettete Fieldmap.xml.</para>
    ''' <para>Der Stream ist mit dem Windows-1252-Codepage geöffnet.</para>
    ''' </summary>
    ''' <returns>xml-Dokument[XmlDocument]</returns>
    Public Function GetFMEntries() As XmlDocument
        Try
            ' Because a TextReader is passed to Load, its Windows-1252 decoding applies instead of
            ' the encoding named in the XML declaration.
            Dim sr = New StreamReader(GetFieldmapXmlStream(), Encoding.GetEncoding("Windows-1252"))
            Dim doc As New XmlDocument
            doc.Load(sr)
            Return doc
        Catch ex As Exception
            ' After the error is shown, the function falls through to return Nothing, so callers
            ' must handle a missing document.
            mdTools.ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' <para>Liefert das eingebettete Fieldmap.xml.</para>
    ''' <para>Der Stream ist mit dem Windows-1252-Codepage geöffnet.</para>
    ''' </summary>
    ''' <returns>xml-Dokument[XDocument]</returns>
    Friend Function GetFMEntries2() As XDocument
        ' Same loading as GetFMEntries but as an XDocument, which DefaultFieldmapEntryRow queries
        ' with LINQ to XML.
        Try
            Dim sr = New StreamReader(GetFieldmapXmlStream(), Encoding.GetEncoding("Windows-1252"))

            Return XDocument.Load(sr)

        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

#Region "Hadelt es das Fieldmapping um ein Produkt B0802. Hier ist notwendig, die Felder zu finden, die zu diesem Produkt gehören."

    ''' <summary>
    ''' Maps a B08xx-style key to the product-table field ID that belongs to it. Every key in the
    ''' distributor, issuer and mandator maps below also appears here, with a different target in
    ''' each map.
    ''' </summary>
    Private smDictProductMappingFields As New Dictionary(Of String, String) From {
                        {"B0802", "21002"},
                        {"B0870", "21003"},
                        {"B0807", "21004"},
                        {"B0808", "21005"},
                        {"B0809", "21006"},
                        {"B0810", "21007"},
                        {"B0602", "21602"},
                        {"B0830", "21850"},
                        {"B0831", "21807"},
                        {"B0826", "21837"},
                        {"B0817", "21838"},
                        {"B0820", "21839"},
                        {"B0822", "21840"},
            {"B0873", "21873"},
            {"B0874", "21874"},
            {"B0875", "21875"},
            {"B0876", "21876"},
            {"B0877", "21877"},
            {"B0871", "21871"},
            {"B0880", "21880"},
            {"B0878", "21878"},
            {"B0879", "21879"},
            {"B0860", "21860"},
            {"B0854", "21895"}}

    ''' <summary>
    ''' The same kind of keys mapped to distributor-side field IDs, all starting "23". This map
    ''' covers fewer keys than the product map, so a key missing here is no error in itself.
    ''' </summary>
    Private smDictDistributorMappingFields As New Dictionary(Of String, String) From {
                        {"B0802", "23020"},
                        {"B0870", "23001"},
                        {"B0807", "23003"},
                        {"B0808", "23004"},
                        {"B0809", "23005"},
                        {"B0810", "23006"},
                        {"B0830", "23812"},
                        {"B0831", "23013"},
                        {"B0826", "23016"},
                        {"B0817", "23014"},
                        {"B0820", "23015"},
                        {"B0822", "23017"},
            {"B0871", "23002"},
            {"B0874", "23022"},
            {"B0875", "23021"},
            {"B0877", "23012"}}

    ''' <summary>
    ''' The targets here contain letters ("2A8xx"), so field IDs must be handled as strings and not
    ''' parsed as numbers.
    ''' </summary>
    Private smDictIssuerMappingFields As New Dictionary(Of String, String) From {
        {"B0870", "2A800"},
        {"B0860", "2A803"},
        {"B0854", "2A806"}
        }


    ''' <summary>
    ''' Only two keys have a mandator-side target.
    ''' </summary>
    Private smDictMandatorMappingFields As New Dictionary(Of String, String) From {
        {"B0860", "H0804"},
        {"B0854", "H0814"}
        }

    ''' <summary>
    ''' Maps an accounting field starting with "24" to a distributor field. "24664" also appears in
    ''' the product accounting map with a different target ("21664"), so the map chosen decides the
    ''' result.
    ''' </summary>
    Private smDictDistributorAccountingMappingFields As New Dictionary(Of String, String) From {
                        {"24664", "23654"}
                        }

    Private smDictProductAccountingMappingFields As New Dictionary(Of String, String) From {
                        {"24364", "21364"},
                        {"24664", "21664"},
                        {"24800", "21856"},
                        {"24801", "21857"},
            {"24802", "21827"},
            {"24803", "21889"},
            {"24804", "21823"},
            {"24806", "21842"},
            {"24807", "21830"},
            {"24808", "21818"},
            {"24809", "21404"},
            {"24805", "21025"},
            {"24810", "21881"}
                        }

    ''' <summary>
    ''' A module-wide object for SyncLock. Dictionary does not synchronize concurrent writes, so
    ''' shared access to the dictionary below from several threads needs a common lock object.
    ''' </summary>
    Private goLockObject As New Object
    ''' <summary>
    ''' A cache of clFieldWithAlias keyed by string. It starts empty and persists for the life of
    ''' the module.
    ''' </summary>
    Private gmoSyntheticFields As New Dictionary(Of String, clFieldWithAlias)

#End Region

#End Region

End Module
End Namespace
