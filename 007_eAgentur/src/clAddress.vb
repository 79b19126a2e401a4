' Maps the address table (table ID B0) onto typed properties and bundles the operations built on
' address rows. These cover loading an address from its own row or from rows of other tables that
' point to it, and creating person rows and link (role) rows. They also cover rendering formatted
' address text through a database function, geocoding, building search names and a concatenation
' key, suppressing duplicates, anonymising, and checking reporting obligations. A link row has a
' type from 50 to 99: its B0895 names the target address and its B06B0 the owning address. Its
' data is copied from the target, minus the list from GetAllExcludedFieldsLinkCopy. Anonymise
' overwrites configured fields, collects identifiers of related customers, contracts, contact
' persons and web logins, and closes their open cases and process states through one bulk object.
' The shared caches are filled lazily under a lock and are not cleared here.
Imports System.ComponentModel
Imports Veldevik.Syntax

<TableID("B0")> Public Class clAddress
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Values are grouped by their Category attribute: below 50 are persons, 50 to 65 and 82 are
    ''' sub-persons, the other values from 70 to 99 are links, 100 is a plain address and 200 an
    ''' asset. GetNewLinkAddressRow accepts only numbers from 50 to 99, so the numeric gaps decide
    ''' which types may become link rows.
    ''' </summary>
    Public Enum enAddressType
        <Description("Einzelperson"), Category("Person")>
        enPerson = 0
        <Description("Firma"), Category("Person")>
        enCompany = 1
        <Description("Ehepaar"), Category("Person")>
        enCouple = 2
        <Description("Erbengemeinschaft"), Category("Person")>
        enHeritage = 3
        <Description("Bank"), Category("Person")>
        enBank = 4
        <Description("Nichtveranlagung"), Category("Person")>
        enNichtVeranlagung = 5
        <Description("Juristische Person"), Category("Person")>
        enLegalEntitity = 6
        <Description("Inländische Behörde"), Category("Person")>
        enDomesticGovernmentBody = 7
        <Description("Sonst. Organisation"), Category("Person")>
        enOtherOrga = 9
        <Description("Ehepartner"), Category("SubPerson")>
        enSpouse = 50
        <Description("Gesellschafter"), Category("SubPerson")>
        enShareholder = 51
        <Description("Erbe"), Category("SubPerson")>
        enHeir = 52
        <Description("Wirtsch. Berechtigter"), Category("SubPerson")>
        enParticipant = 60
        <Description("fiktiv wirtsch. Berechtigter"), Category("SubPerson")>
        enFictitiousParticipant = 61
        <Description("Begünstigter"), Category("SubPerson")>
        enBeneficiary = 65

        <Description("Geschäftsführer"), Category("Link")>
        enDirector = 70
        <Description("Vorstand"), Category("Link")>
        enCEO = 71
        <Description("Aufsichtsratsvorsitzender"), Category("Link")>
        enChairmanSupervisoryBoard = 72
        <Description("Aufsichtsrat"), Category("Link")>
        enMemberSupervisoryBoard = 73
        <Description("Steuerberater"), Category("Link")>
        enTaxAdviser = 80
        <Description("Verwalter"), Category("Link")>
        enAdministrator = 81
        <Description("Handlungsbevollm."), Category("SubPerson")>
        enAuthorizedRepresentative = 82
        <Description("Mittelherkunft"), Category("Link")>
        enSourceOfFunds = 83
        <Description("Prokurist"), Category("Link")>
        enAuthorizedSignatory = 84
        <Description("Registerführer"), Category("Link")>
        enRegistrar = 85
        <Description("handelnde Person"), Category("Link")>
        enActingPerson = 86
        <Description("Gesetzl. Vertreter"), Category("Link")>
        enLegalRepresentative = 87

        <Description("Versandadresse für Beteiligung"), Category("Link")>
        enDispatchAddressForShareLevel = 90
        <Description("Versandadresse für Vertrag"), Category("Link")>
        enDispatchAddressForContractLevel = 91
        <Description("Versandadresse"), Category("Link")>
        enDispatchAddress = 99

        <Description("Anschrift"), Category("Other")>
        enAddress = 100

        <Description("Asset"), Category("Asset")>
        enAsset = 200
    End Enum

    ''' <summary>
    ''' Bit values combined into the integer Verwendung field (B0892). enAll sets all 31 low bits,
    ''' so it contains every usage flag defined now or later.
    ''' </summary>
    <Flags()> Enum enAddressUsage
        <Description("Melde")> enRegister = 1
        <Description("Post")> enPostal = 2
        <Description("Alle")> enAll = &H7FFFFFFF
    End Enum

    ''' <summary>
    ''' Bit positions matching enAddressUsage: bit number n stands for flag value 2^n, so enPostal =
    ''' 1 corresponds to flag value 2. GetAddress defaults its usage argument to bit 1, which is
    ''' postal.
    ''' </summary>
    Enum enAddressUsageBitNo
        <Description("Melde")> enRegister = 0
        <Description("Post")> enPostal = 1
    End Enum
    ''' <summary>
    ''' Passed to GetNewAddressRow, where the number is matched against field B9805 of the type
    ''' lookup to choose the initial address type.
    ''' </summary>
    Enum enAddressArt
        <Description("Person")> enPerson = 0
        <Description("Rolle")> enRole = 1
        <Description("Asset")> enAsset = 5
        <Description("AssetRolle")> enAssetRole = 6
        <Description("Anschrift")> enOther = 9
    End Enum

#Region " Properties "
    ''' <summary>
    ''' Field IDs never copied from a target address onto a link row. These include the key, B06B0,
    ''' the search name, and type, usage, link ID and share fields (B0890–B0898). They also cover
    ''' product B0720, contract B0620 and validity B0406/B0407, so each link row keeps its own
    ''' identity and settings.
    ''' </summary>
    Public Shared ExcludeFieldsForLinkCopy() As String = {"B0000", "B06B0", "B0888", "B0889", "B0890", "B0891",
            "B0892", "B0893", "B0894", "B0895", "B0896", "B0897", "B0898", "B0886", "B0884", "B0848", "B0720",
            "B0620", "B0844", "B0912", "B0401", "B0402", "B0887", "B0406", "B0407"}

    ''' <summary>
    ''' Cache for GetAllExcludedFieldsLinkCopy; stays Nothing until the first call builds it.
    ''' </summary>
    Private Shared garrExcludeFields As List(Of String) = Nothing

    Public Shared Function GetAllExcludedFieldsLinkCopy() As List(Of String)
        ' The lock on the shared array makes concurrent first callers build the list only once.
        ' Every later call returns the same List instance, so callers share it and must not modify
        ' it.
        SyncLock (ExcludeFieldsForLinkCopy)
            If garrExcludeFields IsNot Nothing Then Return garrExcludeFields
            ' The explicit IDs come first, then fields flagged as special fields and fields whose
            ' parameters contain ExcludeFieldForLinkCopy; duplicates are not removed, which is
            ' harmless for Contains checks.
            garrExcludeFields = New List(Of String)
            ' Felder, die explizit ausgespart werden
            garrExcludeFields.AddRange(ExcludeFieldsForLinkCopy)
            ' Felder, die in den Feldern als Sonderfeld markiert sind, ausschließen
            garrExcludeFields.AddRange(xtbl.AD.Table.Fields.FindAll(Function(f) f.IsSpecialField). _
                ConvertAll(Function(f) f.FieldID))
            ' AF Druckparameter sollen nicht kopiert werden!!!
            garrExcludeFields.AddRange(xtbl.AD.Table.Fields.FindAll(Function(f) f.Parameters.Contains("ExcludeFieldForLinkCopy")). _
                ConvertAll(Function(f) f.FieldID))
            Return garrExcludeFields
        End SyncLock
    End Function

    <FieldID("B0890")> Public Property Suchname As String
    ''' <summary>
    ''' When True, GetSuchname returns the stored B0890 unchanged and CopyData leaves a link row's
    ''' search name alone.
    ''' </summary>
    <FieldID("B0843")> Public Property AbwSuchname As Boolean
    ''' <summary>
    ''' When True on a link row, CopyData skips the address block B0813 and field B0812, so a
    ''' manually entered address survives copying from the target.
    ''' </summary>
    <FieldID("B0844")> Public Property AbwAdressfeld As Boolean
    <FieldID("B0813")> Public Property Adressfeld As String
    <FieldID("B0891")> Public Property Typ As enAddressType
    ''' <summary>
    ''' Holds a bitmask of enAddressUsage values; GetNewAddressRow sets 65535 (the low 16 bits) for
    ''' new persons.
    ''' </summary>
    <FieldID("B0892")> Public Property Verwendung As Integer ' Flags are Programatically interpreted as Integer 
    <FieldID("B0893")> Public Property VerwendungOption As Integer ' Flags are Programatically interpreted as Integer 
    ''' <summary>
    ''' Key of the owning address of a link row; link queries filter on it together with LinkID.
    ''' </summary>
    <FieldID("B06B0")> Public Property ParentID As String
    <FieldID("B0802")> Public Property Anrede As String
    <FieldID("B0803")> Public Property Titel As String
    <FieldID("B0804")> Public Property Vorname As String
    <FieldID("B0805")> Public Property Nachname As String
    <FieldID("B0807")> Public Property Strasse As String
    <FieldID("B0809")> Public Property PLZ As String
    <FieldID("B0810")> Public Property Wohnort As String
    <FieldID("B0808")> Public Property Land As String
    <ObsoleteAttribute("replaced by Locale")><FieldID("B0606")> Public Property Sprache As String
    <FieldID("B0408")> Public Property Locale As String
    <FieldID("B0833")> Public Property GebDat As Date?
    <FieldID("B0834")> Public Property GebOrt As String
    <FieldID("B0835")> Public Property GebLand As String
    <FieldID("B0837")> Public Property TodDat As Date?
    <FieldID("B0822")> Public Property EMail1 As String
    <FieldID("B0824")> Public Property MobilTel1 As String
    <FieldID("B0826")> Public Property Web1 As String
    <FieldID("B0817")> Public Property Tel1 As String
    <FieldID("B0820")> Public Property Fax1 As String

    ' Firmen-Daten
    <FieldID("B0870")> Public Property Firma As String
    <FieldID("B0871")> Public Property FirmaZusatz As String
    <FieldID("B0872")> Public Property FirmaSitz As String
    <FieldID("B0873")> Public Property FirmaGruendung As String
    <FieldID("B0608")> Public Property Staat As String
    <FieldID("B0874")> Public Property RegisterNr As String
    <FieldID("B0875")> Public Property Registergericht As String
    <FieldID("B0876")> Public Property Rechtsform As String

    ''' <summary>
    ''' Key of the target address whose data a link row mirrors.
    ''' </summary>
    <FieldID("B0895")> Public Property LinkID As String
    <FieldID("B0898")> Public Property AnteilProzent As Decimal?
    <FieldID("B0414")> Public Property KindOfShare As String

    <FieldID("B0602")> Public Property FinanzamtID As String
    <FieldID("B0830")> Public Property Finanzamt As String
    <FieldID("B0831")> Public Property SteuerNr As String
    <FieldID("B0832")> Public Property SteuerID As String
    <FieldID("B0854")> Public Property GIIN As String
    <FieldID("B0860")> Public Property LegalEntityID As String

    ''' <summary>
    ''' Comma-separated list of serialized row identifiers of addresses marked as not-duplicates;
    ''' parsed by GetIgnoredDuplicates and extended by IgnoreDuplicate.
    ''' </summary>
    <FieldID("B0400")> Public Property IgnoreDup As String

    ''' <summary>
    ''' Looks up the tax-characteristic entry with code "KiSt" for this address, valid at the
    ''' current moment, and returns its rate; Nothing when no such entry exists.
    ''' </summary>
    Public ReadOnly Property KiStSatz As Double?
        Get
            Dim obj As clSteuermerkmale = clSteuermerkmale.FindEntry(Me.DataBlock, "KiSt", Me.Identifier, Date.Now)
            If obj Is Nothing Then Return Nothing
            Return obj.KiStSatz
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Loads the address row by key, always using the table's default owner.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strAdID As String)
        MyBase.New(oDataBlock)
        FillObject(
            oDataBlock.QueryRow(New clRowIdentifier(strAdID, xtbl.AD.Table.DefaultOwner, xtbl.AD.Table),
                                False))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    ''' <summary>
    ''' The row may belong to another table; FillObject resolves or translates it.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock)
        FillObject(oRow)
    End Sub


    ''' <summary>
    ''' The carer's current property values are written into its row first, so FillObject sees
    ''' unsaved edits rather than stale row data.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oCarer As clCarer)
        MyBase.New(oDataBlock)

        oCarer.FillRowFromProperties()
        Me.FillObject(oCarer.Row)
    End Sub

    ''' <summary>
    ''' Same flush-then-fill order as for carers, so the customer's latest property values reach the
    ''' address.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oCustomer As clCustomer)
        MyBase.New(oDataBlock)

        oCustomer.FillRowFromProperties()
        Me.FillObject(oCustomer.Row)
    End Sub
#End Region
    ''' <summary>
    ''' The owner field is set to the table's default owner, the same owner that key lookups in this
    ''' class use.
    ''' </summary>
    Public Overrides Sub SetDefaults()
        SetField("B0999", xtbl.AD.Table.DefaultOwner)
    End Sub

    ''' <summary>
    ''' Rows of the address table are loaded directly. Under the new-address setting, rows of tables
    ''' 10, 13, 50, 45, 21 and 23 are followed through their "&lt;tableID&gt;6B0" field to the
    ''' referenced address row. The recursion then ends, because that query returns a B0 row. Rows
    ''' of other tables leave the object unfilled under that setting. Without the setting, the
    ''' foreign row is translated field by field into an address row.
    ''' </summary>
    Public Overloads Sub FillObject(oRow As clRowData)
        If oRow.TableID = "B0" Then
            MyBase.FillObject(oRow)
            Exit Sub
        End If
        If Settings.DBProps.UseNewAddresses.Value Then
            If IsOneOf(oRow.TableID, "10", "13", "50", "45", "21", "23") Then
                FillObject(DataBlock.QueryRow(
                   New clRowIdentifier(oRow.FieldData(oRow.TableID & "6B0").ValueString, xtbl.AD.Table.DefaultOwner,
                        xtbl.AD.Table), False))
            End If
        Else
            FillObject(clRowData.TranslateRow(oRow, xtbl.AD.Table))
        End If
    End Sub

    ''' <summary>
    ''' Copies each source field onto the link record unless it is excluded or protected by the
    ''' link's own override flags. When oSQL is given, each copied field is also added to that
    ''' statement. Returns True if at least one field was copied, and False for an empty source or
    ''' when every field was skipped.
    ''' </summary>
    Friend Shared Function CopyData(ByVal oSQL As clSQLQuery, ByVal oSource As clRowData, ByVal oLinkRecord As clRowData,
                         arrExcludeFields As List(Of String)) As Boolean
        ' ''\Felder des übergeben Datensatzes auf dem Linkdatensatz übertragen
        Dim bSomeActionsPerformed As Boolean = False
        For Each fld As clRowData.clFieldData In oSource.ToFieldDataArray
            If arrExcludeFields.Contains(fld.FieldID) Then Continue For
            '' Anschriften, BEL-229
            If (fld.FieldID = "B0813" OrElse fld.FieldID = "B0812") AndAlso oLinkRecord.FieldData("B0844").ValueBoolean = True Then
                Continue For
            ElseIf fld.FieldID = "B0890" AndAlso oLinkRecord.FieldData("B0843").ValueBoolean = True Then
                Continue For
            End If
            oLinkRecord.SetFieldData(fld)
            If oSQL IsNot Nothing Then
                oSQL.AddFieldAndValue(fld)
            End If
            bSomeActionsPerformed = True
        Next

        Return bSomeActionsPerformed
    End Function

    ''' <summary>
    ''' Counts customers of this owner whose field 106B0 equals this address key. Zero returns
    ''' Nothing. Exactly one uses that customer's key, and several open a selection dialog filtered
    ''' by the same condition. An empty answer, such as a cancelled dialog, returns Nothing.
    ''' </summary>
    Public Function GetCustomer() As clCustomer
        Dim cond As String =
                DomCond("10999", Me.Owner, "106B0", Key)
        ' MakeBool of the count is False only for zero, so the single- or multi-customer branch
        ' below runs for one or more hits.
        If MakeBool(DataBlock.GetDom("10000", enDOMFunction.DOMCount, cond)) = False Then Return Nothing
        Dim strKey As String = ""
        If MakeInt(DataBlock.GetDom("10000", enDOMFunction.DOMCount, cond)) = 1 Then
            strKey = MakeText(DataBlock.GetDom("10000", enDOMFunction.DOMFirst, cond))
        Else
            strKey = frmComboBoxBox.AskCustomer(DataBlock, Nothing, Nothing, "filter," & cond)
        End If
        If IsNotEmpty(strKey) Then
            Return New clCustomer(DataBlock, New clRowIdentifier(strKey, Owner, xtbl.KU.Table))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads the text for the type number from lookup list B9.
    ''' </summary>
    Public Shared Function GetDescription(nType As Integer) As String
        Return (LookupList.GetDescription("B9", nType))
    End Function

    ''' <summary>
    ''' Builds an unsaved row in the prepared-for-adding state. The key comes from the table counter
    ''' only when bWithCounterValue is True; otherwise the caller must assign one before saving.
    ''' </summary>
    Public Shared Function GetNewAddressRow(oDataBlock As clDataBlock, nArt As enAddressArt,
                                        Optional bWithCounterValue As Boolean =
                                        True) As clRowData
        Dim oRow As New clRowData(xtbl.AD.Table)
        If bWithCounterValue Then oRow.Key = xtbl.AD.Table.GetCounterValue(oDataBlock)
        oRow.Owner = xtbl.AD.Table.DefaultOwner
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        ' Only persons get a default usage: 65535 sets the low 16 usage bits, which covers both
        ' register and postal.
        If nArt = enAddressArt.enPerson Then
            oRow.SetFieldData("B0892", 65535)
        End If
        ' The type becomes the smallest B9000 entry whose B9805 equals the requested kind; for
        ' enRole (1) this is the lowest type number configured with kind 1.
        oRow.SetFieldData("B0891",
                          oDataBlock.GetDom("B9000", enDOMFunction.DOMMin, "B9805," & MakeInt(nArt).ToString)
                          )

        Return oRow
    End Function

    Public Function GetNewLinkAddressRow(nType As enAddressType, Optional nVerwendung As Integer = 0,
                                         Optional nVerwendungOpt As Integer = 0,
                                         Optional strProduct As String = Nothing,
                                         Optional strContract As String = Nothing) As clRowData
        ' Pushes current property values into Row first, so the link copies this address's latest
        ' edits.
        FillRowFromProperties()
        Return GetNewLinkAddressRow(Me.DataBlock, nType, Row, nVerwendung, nVerwendungOpt, strProduct, strContract)
    End Function

    Public Shared Function GetNewLinkAddressRow(oDataBlock As clDataBlock, nType As enAddressType,
                                                oTargetAddress As clRowData, Optional nVerwendung As Integer = 0,
                                                Optional nVerwendungOpt As Integer = 0,
                                                Optional strProduct As String = Nothing,
                                                Optional strContract As String = Nothing) As clRowData
        ' Only types from 50 to 99 pass: enSpouse (50) and enDispatchAddress (99) are accepted,
        ' while enPerson (0) and enAddress (100) throw.
        If nType < 50 OrElse nType >= 100 Then
            Throw New clLocalizedException("Dieser Adresstyp ist nicht für Linkadressen erlaubt")
        End If

        ' The key comes from the autocounter. B06B0 is neither set here nor copied, because it is
        ' in the exclusion list, so the caller must assign the owning address.
        Dim oRow As clRowData = oDataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
        oRow.SetFieldData("B0895", oTargetAddress.Key)
        oRow.SetFieldData("B0891", nType)
        oRow.SetFieldData("B0892", nVerwendung)
        oRow.SetFieldData("B0893", nVerwendungOpt)
        If strProduct IsNot Nothing Then oRow.SetFieldData("B0720", strProduct)
        If strContract IsNot Nothing Then oRow.SetFieldData("B0620", strContract)

        ' Copying after setting type, usage, link, product and contract is safe, because all of
        ' these IDs are in the exclusion list and are not overwritten by target values.
        clAddress.CopyData(Nothing, oTargetAddress, oRow, clAddress.GetAllExcludedFieldsLinkCopy)

        Return oRow
    End Function

    ''' <summary>
    ''' Deletes the first link row with the given parent and target. An empty key on either side
    ''' returns False (Nothing converts to False for a Boolean); otherwise the result is True.
    ''' </summary>
    Public Shared Function DeleteLinkAddressRow(oDataBlock As clDataBlock, strParentKey As String,
                                                strPersonKey As String) As Boolean
        If IsEmpty(strParentKey) OrElse IsEmpty(strPersonKey) Then Return Nothing

        Dim sql As New clSQLQueryNew(xtbl.AD.Table)
        sql.Where.AddSimplePart("B06B0", strParentKey)
        sql.Where.AddSimplePart("B0895", strPersonKey)
        sql.GetFirstRowData(oDataBlock).Delete(oDataBlock)

        Return True
    End Function

    ''' <summary>
    ''' Calls the database command in SQL_EXEC_GETADRESSEPR with a pattern name, address ID, usage
    ''' bit numbers and optional product and contract, and returns its scalar result as text.
    ''' Missing product or contract values are sent as DBNull so the database receives SQL NULL.
    ''' </summary>
    Public Shared Function GetAddress(DataBlock As clDataBlock, strMuster As String, strID As String,
                             Optional nVerwendungBitNo As Integer = 1, Optional nVerwendungOptionalBitNo As Integer = -1,
                             Optional Produkt As String = Nothing, Optional VertragsNr As String = Nothing) As String
        Dim oExec As clExecLayer = DataBlock.ExecLayer
        Dim SQL As String = DBLayer.SQL_EXEC_GETADRESSEPR

        Dim prms(5) As Common.DbParameter
        prms(0) = DBLayer.NewParameter("Muster", strMuster)
        prms(1) = DBLayer.NewParameter("ID", strID)
        prms(2) = DBLayer.NewParameter("Verwendung", nVerwendungBitNo)
        prms(3) = DBLayer.NewParameter("VerwendungOpt", nVerwendungOptionalBitNo)
        prms(4) = DBLayer.NewParameter("Produkt", If(Produkt, CObj(DBNull.Value)))
        prms(5) = DBLayer.NewParameter("VertragsNr", If(VertragsNr, CObj(DBNull.Value)))
        Return MakeText(oExec.ExecuteScalar(SQL, prms))
    End Function

    ''' <summary>
    ''' Cache of the address-field parameters of the database function GetAddressForRow, mapping
    ''' parameter name to SQL type text; filled once on first use.
    ''' </summary>
    Shared gmDictAddressFields As New Dictionary(Of String, String)
    ''' <summary>
    ''' Text gathered while the parameter cache is filled; it is traced and appended to the message
    ''' when the function call fails.
    ''' </summary>
    Shared gmGetAddressForRowDebugInfo As String = ""
    ''' <summary>
    ''' Renders address text such as an address block or salutation from the values held in oRow.
    ''' Unsaved edits, including anonymised values, are therefore reflected. The database function's
    ''' parameters are discovered once from the catalog, and each address-field parameter is filled
    ''' from the matching field of the row. A positional call is then built with the fixed arguments
    ''' first and the address fields after them.
    ''' </summary>
    Shared Function GetAddressForRow(oDataBlock As clDataBlock, oRow As clRowData, strMuster As String,
                                     strID As String, Optional nVerwendungBitNo As Integer = 1,
                                     Optional nVerwendungOptionalBitNo As Integer = -1) As String
        Dim prms As New List(Of Common.DbParameter)()



        ' The lock makes concurrent first callers discover the signature only once; later calls
        ' skip discovery because the dictionary is no longer empty.
        SyncLock (gmDictAddressFields)
            If gmDictAddressFields.Count = 0 Then
                If DBLayer.SQLServer Then
                    gmGetAddressForRowDebugInfo &= "Lese Parameter aus Information_Schema Tabelle" & vbCrLf
                    ' Reads the input parameters in declared order; Substring(1) strips the
                    ' leading "@" from each name. Only names starting with AD_ are kept, and AD_ID
                    ' is skipped because it is passed separately. nvarchar types get their length,
                    ' giving text such as nvarchar(100).
                    Using reader As Common.DbDataReader =
                        oDataBlock.ExecLayer.ExecuteDataReader(
                            "SELECT PARAMETER_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH from INFORMATION_SCHEMA.PARAMETERS where specific_name='GetAddressForRow'  AND IS_RESULT='NO' ORDER BY ORDINAL_POSITION ASC",
                            Nothing, Nothing, True, True)
                        While reader.Read
                            Dim strName As String = reader.GetString(0).Substring(1)
                            gmGetAddressForRowDebugInfo &= "  Feld " & strName
                            If Not strName.StartsWith("AD_") Then
                                gmGetAddressForRowDebugInfo &= "  -> kein AD Feld -> überspringen" & vbCrLf
                            ElseIf gmDictAddressFields.ContainsKey(strName) OrElse strName.EqualsCI("AD_ID") Then

                                gmGetAddressForRowDebugInfo &= "  ID-Spalte -> übespringen " & vbCrLf
                            Else
                                Dim strType As String = reader.GetString(1)
                                gmGetAddressForRowDebugInfo &= " Typ aus db: " & strType
                                If strType = "nvarchar" Then strType &= "(" & reader.GetInt32(2) & ")"
                                gmGetAddressForRowDebugInfo &= " -> strType = " & strType & vbCrLf
                                gmDictAddressFields.Add(strName, strType)
                            End If
                        End While
                    End Using
                    gmGetAddressForRowDebugInfo &= "gmDictAddressFields.Count=" & gmDictAddressFields.Count & vbCrLf
                    mdTracer.TraceInfo("GetAddressForRow gmGetAddressForRowDebugInfo=" & gmGetAddressForRowDebugInfo)
                ElseIf DBLayer.Postgres OrElse DBLayer.WebPostgres Then
                    ' Reads the argument names and argument type numbers of the function from the
                    ' Postgres catalog. The function is found only if one of its argument names
                    ' contains "ad_". Each type number is then looked up in pg_type to obtain a
                    ' type name.
                    Dim strArrFieldNames() As String = CType(oDataBlock.ExecLayer.ExecuteScalar("SELECT proargnames FROM pg_proc where proname= 'getaddressforrow' AND 0 < (SELECT COUNT(*) FROM unnest(proargnames) AS argnames where LOWER(argnames) like '%ad\_%')"), String())
                    Dim intArrFieldTypes() As Integer = CType(oDataBlock.ExecLayer.ExecuteScalar("SELECT proargtypes FROM pg_proc where proname= 'getaddressforrow' AND 0 < (SELECT COUNT(*) FROM unnest(proargnames) AS argnames where LOWER(argnames) like '%ad\_%')"), Integer())

                    Dim cnt As Integer = 0
                    For Each strFieldName As String In strArrFieldNames

                        Dim strTypName As String = MakeText(oDataBlock.ExecLayer.ExecuteScalar("SELECT typname FROM pg_type where typelem = " & intArrFieldTypes(cnt) & "")).Trim
                        If gmDictAddressFields.ContainsKey(strFieldName) OrElse CStr(strFieldName).EqualsCI("AD_ID") Then Continue For
                        gmDictAddressFields(strFieldName) = strTypName
                        cnt += 1
                    Next
                End If
            End If
        End SyncLock

        ' Each cached parameter is matched to a field by its real column name; on Postgres the
        ' prefix funct_ad is first replaced by ad. A row value of Nothing is sent as DBNull, and
        ' unmatched funct_ad parameters still get a DBNull parameter. Other unmatched names get no
        ' parameter.
        For Each kv As KeyValuePair(Of String, String) In gmDictAddressFields
            Dim fm As FieldMap.Entry = FieldMap.FieldbyRealName(If(DBLayer.SQLServer, kv.Key, kv.Key.Replace("funct_ad", "ad")))
            If fm IsNot Nothing Then
                Dim val As Object = oRow.FieldData(fm).Value
                If val Is Nothing Then val = DBNull.Value
                prms.Add(DBLayer.NewParameter("@" & fm.RealFieldName, val))
            ElseIf kv.Key.StartsWithAnyOf("funct_ad") Then
                prms.Add(DBLayer.NewParameter("@" & If(DBLayer.SQLServer, kv.Key, kv.Key.Replace("funct_ad", "ad")), DBNull.Value))
            End If
        Next

        ' Builds the trailing argument list in dictionary order, with each entry as ", name" plus
        ' a line break. On SQL Server names get "@"; when DBLayer.Postgres is set, only funct_ad
        ' names are listed.
        Dim strParams As String = String.Join("", gmDictAddressFields.Select(Function(x) If(Not DBLayer.Postgres OrElse x.Key.StartsWithCI("funct_ad"), ", " & If(DBLayer.SQLServer, "@", "") & x.Key & vbCrLf, "")))

        prms.Add(DBLayer.NewParameter("@Muster", strMuster))
        prms.Add(DBLayer.NewParameter("@ID", strID))
        prms.Add(DBLayer.NewParameter("@Verwendung", nVerwendungBitNo))
        prms.Add(DBLayer.NewParameter("@VerwendungOpt", nVerwendungOptionalBitNo))
        prms.Add(DBLayer.NewParameter("@Produkt", DBNull.Value))
        prms.Add(DBLayer.NewParameter("@VertragsNr", DBNull.Value))
        prms.Add(DBLayer.NewParameter("@Reserved", DBNull.Value))
        prms.Add(DBLayer.NewParameter("@AD_ID", strID))

        ' On SQL Server this produces "SELECT dbo.GetAddressForRow(@Muster, @ID, @Verwendung ,
        ' @VerwendungOpt, @Produkt, @VertragsNr, @AD_...)"; otherwise "RETURN
        ' GetAddressForRow(Muster, ...)" without prefixes.
        Dim ADSQL As String = If(DBLayer.SQLServer, "SELECT", "RETURN") & " " + If(DBLayer.SQLServer, "dbo.", "") + "GetAddressForRow(" +
            If(DBLayer.SQLServer, "@", "") & "Muster, " +
            If(DBLayer.SQLServer, "@", "") & "ID, " +
            If(DBLayer.SQLServer, "@", "") & "Verwendung , " +
            If(DBLayer.SQLServer, "@", "") & "VerwendungOpt, " +
            If(DBLayer.SQLServer, "@", "") & "Produkt, " +
            If(DBLayer.SQLServer, "@", "") & "VertragsNr" & strParams & ")"
        ' Traces parameter declarations together with the statement so the call can be replayed by
        ' hand.
        mdTracer.TraceDebug(GetDeclaresForParameters(prms) & vbCrLf & ADSQL)


        Dim strADAnrede As String
        ' Any failure is rethrown with only the original message plus the discovery debug text,
        ' which helps when the function signature and the field map disagree.
        Try
            strADAnrede = DBLayer.ExecAdressForRowQuery(oDataBlock, ADSQL, prms.ToArray)
        Catch e As Exception
            Throw New mimevel.common.Exceptions.MimevelException(e.Message & vbCrLf & vbCrLf & "--- Debug Info -- " & vbCrLf & gmGetAddressForRowDebugInfo)
        End Try
        Return strADAnrede

    End Function
    ''' <summary>
    ''' Returns the first link row with the given target and parent; no owner or type filter is
    ''' applied.
    ''' </summary>
    Shared Function GetLinkAddressRow(oDataBlock As clDataBlock, strLinkID As String,
                                      strParentID As String) As clRowData
        Dim oSQL As clSQLQueryNew
        oSQL = New clSQLQueryNew(xtbl.AD.Table)
        oSQL.Where.AddSimplePart("B0895", strLinkID)
        oSQL.Where.AddSimplePart("B06B0", strParentID)
        Return oSQL.GetFirstRowData(oDataBlock)
    End Function

    ''' <summary>
    ''' Returns the target address rows, not the link rows, for the role currently valid under the
    ''' parent.
    ''' </summary>
    Shared Function GetMainAddressRowsForRole(oDataBlock As clDataBlock, strParentID As String,
                                              nType As Integer) As List(Of clRowData)

        Return GetAddressRoleQuery(strParentID, nType).GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Same selection as GetMainAddressRowsForRole, loaded as clAddress objects.
    ''' </summary>
    Shared Function GetMainAddressesForRole(oDataBlock As clDataBlock, strParentID As String,
                                          nType As Integer) As List(Of clAddress)

        Return GetAddressRoleQuery(strParentID, nType).GetRows(Of clAddress)(oDataBlock, Function(db, rd) New clAddress(db, rd))
    End Function

    ''' <summary>
    ''' The inner query selects the target keys (B0895) of link rows under the parent with the given
    ''' type, a non-empty target, the default owner and a validity range covering today. A missing
    ''' start or end date counts as open. The outer query returns the address rows with those keys.
    ''' Example: a spouse link (type 50) from P to X whose end date was yesterday leaves X out.
    ''' </summary>
    Private Shared Function GetAddressRoleQuery(strParentID As String, nRoleType As Integer) As clSQLQueryNew
        Dim sqlChoosen As clSQLQueryNew = New clSQLQueryNew(xtbl.AD.Table)
        sqlChoosen.Fields.Add("B0895")
        sqlChoosen.Where.AddSimplePart("B06B0", strParentID)
        sqlChoosen.Where.AddSimplePart("B0891", nRoleType)
        sqlChoosen.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B0895"))
        sqlChoosen.Where.AddSimplePart("B0999", xtbl.AD.Table.DefaultOwner)
        sqlChoosen.Where.AddSimplePart("B0406", Date.Today, enClause_Operator.Clause_EqualorLessorNull)
        sqlChoosen.Where.AddSimplePart("B0407", Date.Today, enClause_Operator.Clause_EqualorGreaterorNull)


        Dim sql = New clSQLQueryNew(xtbl.AD.Table)
        sql.Where.AddSimpleInPart("B0000", sqlChoosen)
        sql.Where.AddSimplePart("B0999", xtbl.AD.Table.DefaultOwner)

        Return sql
    End Function

    ''' <summary>
    ''' Splits IgnoreDup at commas, dropping empty pieces, and deserializes each piece; an empty
    ''' field yields an empty list.
    ''' </summary>
    Public Function GetIgnoredDuplicates() As List(Of clRowIdentifier)
        Dim arr As New List(Of clRowIdentifier)
        If IsNotEmpty(IgnoreDup) Then
            Array.ForEach(IgnoreDup.Split(","c, StringSplitOptions.RemoveEmptyEntries),
                          Sub(o) arr.Add(clRowIdentifier.DeSerialize(o)))
        End If
        Return arr
    End Function

    ''' <summary>
    ''' Geocodes at most 10 addresses whose longitude (B0847) is still null. Rows that get no result
    ''' stay null and are picked up again by the next call.
    ''' </summary>
    Public Shared Sub UpdateMissingGeoLocations(DataBlock As clDataBlock)
        Dim SQL As New clSQLQueryNew()

        SQL.MaxRecords = 10
        SQL.From.Table = xtbl.AD.Table
        SQL.Fields.AddRange(New String() {"B0000", "B0999", "B0847", "B0846",
                                          "B0807", "B0808", "B0809", "B0810"})
        SQL.Where.AddSimplePart("B0847", Nothing, enClause_Operator.Clause_IS)
        For Each rd As clRowData In SQL.GetRowDataList(DataBlock)
            UpdateGeoLocation(DataBlock, rd)
        Next
    End Sub

    ''' <summary>
    ''' Builds "street, zip city" plus a country suffix and geocodes it. Coordinates are stored and
    ''' saved immediately only when the latitude is non-zero, so a zero latitude counts as no
    ''' result.
    ''' </summary>
    Public Shared Sub UpdateGeoLocation(DataBlock As clDataBlock, rd As clRowData)
        ' Maps the stored country code to a suffix: "D" or empty adds nothing, "A" adds ", AT",
        ' "C" adds ", CH", and any other code is appended as it is.
        Dim strLandToGoogle = Function(strLand As String)
                                  If String.IsNullOrEmpty(strLand) Then Return ""
                                  Select Case strLand
                                      Case "D" : Return ""
                                      Case "A" : Return ", AT"
                                      Case "C" : Return ", CH"
                                      Case Else
                                          Return ", " & strLand
                                  End Select
                              End Function
        ' Example: "Hauptstr. 1", "1010", "Wien", "A" gives "Hauptstr. 1, 1010 Wien, AT".
        Dim strValue As String = rd.FieldData("B0807").ValueString & ", " & rd.FieldData("B0809").ValueString &
            " " & rd.FieldData("B0810").ValueString & strLandToGoogle(rd.FieldData("B0808").ValueString)

        Dim geo As clGeoCodeAnswer = mdEService.GetGeoCoding(strValue)
        mdTracer.Trace(strValue & " ===> " & geo.FullAddress)
        If geo.Latitude <> 0 Then
            ' The longitude goes to B0847 and the latitude to B0846; B0847 is the field
            ' UpdateMissingGeoLocations tests for null.
            rd.SetFieldData("B0847", geo.Longitude)
            rd.SetFieldData("B0846", geo.Latitude)
            rd.Save(DataBlock)
        End If
    End Sub

    ''' <summary>
    ''' Returns the decoded text of the "Hinweistext" property valid today for the address. The
    ''' property is read from the property tables when central events are enabled, and otherwise
    ''' from customer events; only the first value returned is used.
    ''' </summary>
    Shared Function GetAddressHint(oDataBlock As clDataBlock, strAddressId As String) As String
        Dim prms As New List(Of Common.DbParameter)()
        prms.Add(DBLayer.NewParameter("AddressID", strAddressId))
        Dim SQL As String = ""
        If Settings.DBProps.UseCentralEvents.Value Then
            ' A missing start date is replaced by yesterday and a missing end date by tomorrow, so
            ' open bounds always include today in the BETWEEN test.
            SQL = "SELECT PJ_Value " & vbCrLf &
                  "FROM Agentur_PJ_Properties WITH (NOLOCK)" & vbCrLf & "INNER JOIN Agentur_PC_PropertyTypes  WITH (NOLOCK) ON PC_ID = PJ_Property AND PC_Owner = PJ_Owner " &
                  vbCrLf &
                  "WHERE PC_Property = 'Hinweistext' " & vbCrLf & "AND PJ_TargetID = @AddressID AND PJ_TargetTable = 'B0' AND PJ_TargetOwner = @AddressOwner" & vbCrLf &
                  "AND Convert(DATE, GetDate()) BETWEEN IsNull(PJ_ValidFrom, DateAdd(d, -1, Convert(DATE, GetDate()))) AND IsNull(PJ_ValidTo, DateAdd(d, 1, Convert(DATE, GetDate())))"
            prms.Add(DBLayer.NewParameter("AddressOwner", xtbl.AD.Table.DefaultOwner))
        Else
            SQL = "SELECT EK_Betreff " & vbCrLf &
                  "FROM crm_EK_EreignisseKunde  WITH (NOLOCK)" & vbCrLf &
                  "WHERE EK_Property = 'Hinweistext' " & vbCrLf & "AND EK_AddressID = @AddressId " & vbCrLf &
                  "AND Convert(DATE, GetDate()) BETWEEN IsNull(EK_TerminBeginn, DateAdd(d, -1, Convert(DATE, GetDate()))) AND IsNull(EK_TerminEnde, DateAdd(d, 1, Convert(DATE, GetDate())))"
        End If
        Return Decode(
                MakeText(oDataBlock.DataEngine.GetValueFromQuery(SQL, False, prms.ToArray)))
    End Function

    Public Function GetSuchname() As String
        Return GetSuchname(Me.DataBlock, Me.Row)
    End Function

    ''' <summary>
    ''' Reads the search-name template of lookup list B9 for the row's type and owner. A set
    ''' override flag B0843 returns the stored B0890 as it is. Otherwise the template is evaluated
    ''' against the row and leading and trailing commas are trimmed, which drops separators left by
    ''' empty parts. With no template the result is Nothing.
    ''' </summary>
    Public Shared Function GetSuchname(oDatablock As clDataBlock, oRow As clRowData) As String
        Dim strTemplate As String =
                Decode(CStr(oDatablock.GetDom("B9809", enDOMFunction.DOMFirst,
                                           "B9000," & oRow.FieldData("B0891").ValueString & "&B9999," &
                                           oRow.Owner)))
        If oRow.FieldData("B0843").ValueBoolean Then
            Return oRow.FieldData("B0890").ValueString
        ElseIf IsNotEmpty(strTemplate) Then
            Return ExecuteXText(oDatablock, strTemplate, oRow).Trim(","c, ","c)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' "Migration Factory Concatenation String"-Merkmal
    ''' </summary>
    ''' <remarks>Die Konkatenation setzt sich zusammen aus dem Land, dem Geburtsdatum in der Form "JJJJMMTT",
    ''' den fünf führenden Zeichen des Vornamens und den fünf führenden Zeichen des Nachnamens.</remarks>
    Public ReadOnly Property ConcatID() As String
        Get
            ' Only single persons get a key; every other type returns an empty string.
            If Typ <> enAddressType.enPerson Then Return ""

            ' The concatenation starts with the country code followed by the birth date as
            ' returned by ShiftDate, formatted as yyyyMMdd.
            Dim strResult As String = "" & Land & ShiftDate(GebDat).ToString("yyyyMMdd")
            ' Only the first word of the upper-cased first name is used. Example: "Jörg Peter"
            ' becomes "JÖRG", then "JORG", and is padded to "JORG#".
            Dim strForename As String = MakeText(Vorname).ToUpper.Trim
            If strForename.Contains(" ") Then strForename = strForename.Substring(0, strForename.IndexOf(" "c))
            strForename = ReplaceConcatSpecialChars(strForename)
            strForename = strForename.PadRight(5, "#")
            strResult &= strForename.Substring(0, 5)

            ' Example: "von Müller" is upper-cased, loses the prefix "VON ", maps Ü to U giving
            ' "MULLER", and contributes "MULLE"; short names are padded with "#" to five
            ' characters.
            Dim strLastName As String = MakeText(Nachname).ToUpper.Trim
            strLastName = ReplaceConcatPrefixes(strLastName)
            strLastName = ReplaceConcatSpecialChars(strLastName)
            strLastName = strLastName.PadRight(5, "#")
            strResult &= strLastName.Substring(0, 5)

            Return strResult
        End Get
    End Property

    ''' <summary>
    ''' Replaces accented letters with their base letter and then removes every character outside
    ''' A–Z and a–z. Spaces, hyphens and apostrophes therefore disappear: "O'NEIL" becomes "ONEIL".
    ''' </summary>
    Private Function ReplaceConcatSpecialChars(strValue As String) As String
        Dim dictSpecialChars As New Dictionary(Of Char, String)
        dictSpecialChars.Add("A"c, "ÄäÀàÁáÂâÃãÅåǍǎĄąĂăÆæ")
        dictSpecialChars.Add("C"c, "ÇçĆćĈĉČč")
        dictSpecialChars.Add("D"c, "ĎđĐďð")
        dictSpecialChars.Add("E"c, "ÈèÉéÊêËëĚěĘę")
        dictSpecialChars.Add("G"c, "ĜĝĢģĞğ")
        dictSpecialChars.Add("H"c, "Ĥĥ")
        dictSpecialChars.Add("I"c, "ÌìÍíÎîÏïI")
        dictSpecialChars.Add("J"c, "Ĵĵ")
        dictSpecialChars.Add("K"c, "Ķķ")
        dictSpecialChars.Add("L"c, "ĹĺĻļŁłĽľ")
        dictSpecialChars.Add("N"c, "ÑñŃńŇň")
        dictSpecialChars.Add("O"c, "ÖöÒòÓóÔôÕõŐőØøŒœ")
        dictSpecialChars.Add("R"c, "ŔŕŘř")
        dictSpecialChars.Add("S"c, "ẞßŚśŜŝŞşŠšȘș")
        dictSpecialChars.Add("T"c, "ŤťŢţÞþȚț")
        dictSpecialChars.Add("U"c, "ÜüÙùÚúÛûŰűŨũŲųŮů")
        dictSpecialChars.Add("W"c, "Ŵŵ")
        dictSpecialChars.Add("Y"c, "ÝýŸÿŶŷ")
        dictSpecialChars.Add("Z"c, "ŹźŽžŻż")

        For Each kv As KeyValuePair(Of Char, String) In dictSpecialChars
            For Each c As Char In kv.Value.ToCharArray
                strValue = strValue.Replace(c, kv.Key)
            Next
        Next
        strValue = strValue.RegexReplace("[^a-zA-Z]", "")
        Return strValue
    End Function

    ''' <summary>
    ''' Removes at most one leading name prefix, compared case-insensitively and only when followed
    ''' by a space. The list is walked from the end, so longer variants listed after their shorter
    ''' stem are tried first. "VAN DER BERG" matches "van der " before "van ", giving "BERG".
    ''' </summary>
    Private Function ReplaceConcatPrefixes(strValue As String) As String
        'Aufrellen der Namen-Präfixe gemäß Konkantenation_Migration_Factory v4 f
        Dim arrPrefixes As String() = "am, auf, auf dem, aus der, d, da, de, de l’, del, de la, de le, di, do, dos, du, im, la, le, mac, mc, mhac, mhíc, mhic giolla, mic, ni, ní, níc, o, ó, ua, ui, uí, van, van de, van den, van der, vom, von, von dem, von den, von der".Split(","c)
        For i As Integer = arrPrefixes.Length - 1 To 0 Step -1
            Dim strPrefix As String = arrPrefixes(i).Trim & " "
            If strValue.StartsWithCI(strPrefix) Then
                Return strValue.Substring(strPrefix.Length).Trim
            End If
        Next
        Return strValue
    End Function

    ''' <summary>
    ''' Parameters for the anonymisation queries: the given key and this address's owner.
    ''' </summary>
    Private Function GetAnonymiseParameters(strKey As String) As Common.DbParameter()
        Return {DBLayer.NewParameter("Key", strKey), DBLayer.NewParameter("Owner", Me.Owner)}
    End Function

    ''' <summary>
    ''' Anonymises this address and everything tied to it in a fixed order. First this address's
    ''' configured fields are overwritten and its derived texts rebuilt from the new values, and the
    ''' result is flushed. Then related table rows, customers with their contracts and web logins,
    ''' contact persons, prospect data and remaining web logins follow. Every identifier touched is
    ''' collected in arrRI, which then selects the cases to complete and the process states to
    ''' finish. All of this is written through one bulk object.
    ''' </summary>
    Public Sub Anonymise()
        Dim bulk As New clRowObjectsBulk

        Dim arrRI As New List(Of clRowIdentifier)
        arrRI.Add(Me.Identifier)

        ' Only fields of the address table (prefix B0) from the comma-separated setting apply
        ' here.
        For Each fieldName In Settings.DBProps.FieldsToAnonymise.Value.Split(","c)
            fieldName = fieldName.Trim
            If Not fieldName.StartsWith("B0") Then
                Continue For
            End If

            ' First and last names keep their first letter padded with x to ten characters:
            ' "Maria" becomes "Mxxxxxxxxx". Unformatted strings become ten x, and every other
            ' field is cleared.
            If IsOneOf(fieldName, "B0804", "B0805") Then
                Me.SetField(fieldName, Left(MakeText(GetField(fieldName)), 1).PadRight(10, "x"c))
            Else
                Dim fmEntry As FieldMap.Entry = FieldMap(fieldName)
                If fmEntry.FieldType = enFieldType.enString AndAlso
                         IsEmpty(fmEntry.FieldFormat) Then
                    Me.SetField(fieldName, "xxxxxxxxxx")
                Else
                    Me.SetField(fieldName, Nothing)
                End If
            End If
        Next

        ' Search name, address block and letter salutation are recomputed from the already
        ' anonymised in-memory row, with usage -1 for both bit arguments.
        Me.SetField("B0890", GetSuchname())
        Me.SetField("B0813", Trim(GetAddressForRow(DataBlock, Me.Row, "AD_Anschrift", Me.Key, -1, -1)))
        Me.SetField("B0812", Trim(GetAddressForRow(DataBlock, Me.Row, "AD_Briefanrede", Me.Key, -1, -1)))

        Me.SetField("B0889", True)
        ' The x913 flag set here is also set on every anonymised related row below.
        Me.SetField("B0913", True)
        Me.SaveBulk(bulk)

        '' Euro-Kontoverbindungen, Legitimationen und Steuerbehelfe (ausländische Steuer)
        bulk.SaveAnonymise(DataBlock)

        ' Each entry maps a table ID to a query selecting its rows that belong to this address.
        ' The B0 entry covers child address rows whose parent is this address. Tables Q4 and Q6
        ' are added only when their field and tables exist.
        Dim tablesToAnonymise As New Dictionary(Of String, String)
        tablesToAnonymise.Add("B3", "SELECT * FROM Agentur_LE_Legitimation WHERE LE_AddressID = @Key AND LE_Owner = @Owner")
        tablesToAnonymise.Add("B2", "SELECT * FROM Agentur_KV_Kontoverbindungen WHERE KV_AddressID = @Key AND KV_Owner = @Owner")
        tablesToAnonymise.Add("B4", "SELECT * FROM Agentur_AU_AuslandsSteuer WHERE AU_AddressID = @Key AND AU_Owner = @Owner")
        tablesToAnonymise.Add("B0", "SELECT * FROM Agentur_AD_Adressen WHERE AD_ParentID = @Key AND AD_Owner = @Owner")
        tablesToAnonymise.Add("50", "SELECT * FROM Agentur_BE_Betreuer WHERE BE_AddressID = @Key AND BE_Owner = @Owner")
        tablesToAnonymise.Add("6G", "SELECT Fonds_LM_LastschriftMandate.* FROM Fonds_LM_LastschriftMandate INNER JOIN Agentur_ZK_ZweckKonten ON LM_ZweckKontoID = ZK_ID AND LM_Vertrieb = ZK_Owner INNER JOIN Agentur_KV_Kontoverbindungen ON ZK_KontoVerbindung = KV_ID AND ZK_Owner = KV_Owner WHERE KV_AddressID = @Key AND KV_Owner = @Owner")
        If FieldMap.ContainsKey("Q46B0") Then
            If TableMap.ContainsKey("Q4") Then tablesToAnonymise.Add("Q4", "SELECT * FROM AIFM_MD_MeldungsDetails WHERE MD_AddressID = @Key AND MD_Owner = @Owner")
            If TableMap.ContainsKey("Q6") Then tablesToAnonymise.Add("Q6", "SELECT AIFM_MS_MeldungsSubDetails.* FROM AIFM_MS_MeldungsSubDetails INNER JOIN AIFM_MD_MeldungsDetails ON MD_ID = MS_MeldungsDetailID AND MD_Owner = MS_Owner WHERE MD_AddressID = @Key AND MD_Owner = @Owner")
        End If
        For Each kv As KeyValuePair(Of String, String) In tablesToAnonymise
            For Each rd As clRowData In DataBlock.GetDataEngine.GetRowDataList(kv.Value, GetAnonymiseParameters(Me.Key), True)
                ' For each related row, only configured fields whose ID starts with that table's
                ' ID are changed. Non-empty strings become ten x; empty strings and non-string
                ' fields are cleared.
                For Each fieldName In Settings.DBProps.FieldsToAnonymise.Value.Split(","c)
                    fieldName = fieldName.Trim
                    If Not fieldName.StartsWith(kv.Key) Then
                        Continue For
                    End If

                    Dim fmEntry As FieldMap.Entry = FieldMap(fieldName)
                    If fmEntry.FieldType = enFieldType.enString Then
                        Dim fd As clRowData.clFieldData = rd.FieldData(fieldName)
                        If IsNotEmpty(fd.ValueString) Then
                            rd.SetFieldData(fieldName, "xxxxxxxxxx")
                        Else
                            rd.SetFieldData(fieldName, Nothing)
                        End If
                    Else
                        rd.SetFieldData(fieldName, Nothing)
                    End If
                Next
                rd.SetFieldData(kv.Key & "913", True)
                rd.SaveBulk(bulk)
            Next
        Next

        '' Kunden und ihre Verträge anonymisieren
        For Each rdKunde As clRowData In DataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_KU_Kunden WHERE KU_AddressID = @Key AND KU_Owner = @Owner", GetAnonymiseParameters(Me.Key), True)
            arrRI.Add(rdKunde.Identifier)

            '' Verträge anonymisieren
            For Each rdVertrag As clRowData In DataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_VT_Vertraege WHERE VT_MgNr = @Key AND IsNUll(VT_t20t10owner, @Owner) = @Owner", GetAnonymiseParameters(rdKunde.Key), True)
                ' One BN identifier per customer key and contract owner is collected; the Contains
                ' check keeps it from being added twice.
                If Not arrRI.Contains(New clRowIdentifier(rdKunde.Key, rdVertrag.Owner, xtbl.BN.Table)) Then arrRI.Add(New clRowIdentifier(rdKunde.Key, rdVertrag.Owner, xtbl.BN.Table))
                arrRI.Add(rdVertrag)
            Next

            '' Kundendaten
            If FieldMap.ContainsKey("10809") Then
                rdKunde.SetFieldData("10809", True)
                rdKunde.SaveBulk(bulk)
            End If

            '' WebLogin anonymisieren
            For Each rdWebLogin As clRowData In DataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_WL_WebLogins WHERE WL_TargetTable = '10' AND WL_TargetKey = @Key AND WL_Owner = @Owner", GetAnonymiseParameters(rdKunde.Key), True)
                arrRI.Add(rdWebLogin.Identifier)
                rdWebLogin.SetFieldData("45808", True)
                rdWebLogin.SaveBulk(bulk)
            Next
        Next

        '' Ansprechpartner und deren WebLogin anonymisieren
        For Each rdAP As clRowData In DataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_BE_Betreuer WHERE BE_AddressID = @Key AND BE_Owner = @Owner", GetAnonymiseParameters(Me.Key), True)
            arrRI.Add(rdAP.Identifier)

            '' Ansprechpartner anonymisieren
            If FieldMap.ContainsKey("50809") Then
                rdAP.SetFieldData("50809", True)
                rdAP.SaveBulk(bulk)
            End If

            '' WebLogin anonymisieren
            For Each rdWebLogin As clRowData In DataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_WL_WebLogins WHERE WL_TargetTable = '50' AND WL_TargetKey = @Key AND WL_Owner = @Owner", GetAnonymiseParameters(rdAP.Key), True)
                arrRI.Add(rdWebLogin.Identifier)
                rdWebLogin.SetFieldData("45808", True)
                rdWebLogin.SaveBulk(bulk)
            Next
        Next

        ' Prospect rows are only collected, so their identifiers take part in the case and
        ' process-state filters.
        For Each rdIN As clRowData In DataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_ID_InteressentenDaten WHERE ID_AddressID = @Key AND ID_Owner = @Owner", GetAnonymiseParameters(Me.Key), True)
            arrRI.Add(rdIN.Identifier)
        Next

        '' WebLogins von Webseitenbesuchern anonimiseren (ohne Anbindung über Kunde oder Ansprechpartner)
        Dim sql As New clSQLQueryNew(xtbl.WL.Table)
        sql.Where.AddSimplePart("456B0", Key)
        sql.Where.AddSimplePart("45999", Owner)
        sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotIn("456B0",
                                arrRI.Where(Function(riWL) riWL.TableID = "45").Select(Function(riWL) riWL.Key).ToArray))
        For Each rdWebLogin As clRowData In DataBlock.GetDataEngine.GetRowDataList(sql.GetSQL, Nothing, True)
            arrRI.Add(rdWebLogin.Identifier)
            rdWebLogin.SetFieldData("45808", True)
            rdWebLogin.SaveBulk(bulk)
        Next

        '' Undone KYC-Cases, die zur Adresse gehören bzw. deren Ansprechpartner anonymisiert werden, erledigen
        Dim filter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        For Each ri As clRowIdentifier In arrRI
            filter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(ri, "7R808", "7R809", "7R807"))
        Next


        Dim arrCaseKeys As New List(Of String)

        ' Only with case-management licensing are unfinished cases matching the filter completed
        ' now by the current user and flagged 7R913; their keys are kept for the process-state
        ' filter.
        If LicenseCheckPositive(enLicenseTask.StartIxbeRenCaseManagement) Then
            Dim casesToClose As New clSQLQueryNew(xtbl.CA.Table)
            casesToClose.Where.AddSimplePart("7R801", clCase.enCaseStatus.enCompleted, enClause_Operator.Modifier_NOT)
            casesToClose.Where.Parts.Add(filter)

            For Each cs In casesToClose.GetRows(Of clCase)(DataBlock, Function(db, rd) New clCase(db, rd))
                cs.Status = clCase.enCaseStatus.enCompleted
                cs.Completed = Date.Now
                cs.CompletedBy = SessionInfo.User.UserID
                cs.FillRowFromProperties()
                With cs.Row
                    .SetFieldData("7R913", True)
                    .SaveBulk(bulk)
                End With
                arrCaseKeys.Add(cs.Key)
            Next
        End If


        ' Open process states, those with 78811 null, are finished when they reference any
        ' collected identifier or any case closed above through 78810.
        Dim sqlProcessState As New clSQLQueryNew(xtbl.WV.Table)
        sqlProcessState.Where.AddSimplePart("78811", Nothing, enClause_Operator.Clause_IS)
        filter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        For Each ri As clRowIdentifier In arrRI
            filter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(ri, "78801", "78802", "78800"))
        Next

        If arrCaseKeys.Count > 0 Then
            For Each strCaseKey As String In arrCaseKeys
                filter.AddSimplePart("78810", strCaseKey)
            Next
        End If

        sqlProcessState.Where.Parts.Add(filter)

        For Each ps As clProcessState In sqlProcessState.GetRows(Of clProcessState)(DataBlock, Function(db, rd) New clProcessState(db, rd))
            ps.Done()
            ps.SaveBulk(bulk)
        Next

        ' The second flush writes all related rows, cases and process states gathered since the
        ' first one.
        bulk.SaveAnonymise(DataBlock)
    End Sub

    ''' <summary>
    ''' Marks riDup and this address as mutual non-duplicates. Non-address identifiers, this address
    ''' itself, empty identifiers and entries already listed take the first branch only when all its
    ''' conditions hold.
    ''' </summary>
    Public Sub IgnoreDuplicate(riDup As clRowIdentifier)
        If riDup.TableID = "B0" AndAlso Not Me.Identifier.Compare(riDup) AndAlso Not GetIgnoredDuplicates.Contains(riDup) AndAlso Not riDup.IsEmpty Then

            ' Saving before the call on the other address ends the recursion. The other address
            ' adds this one and calls back on a freshly loaded copy, which now already lists it,
            ' so that copy takes the second branch. There it finds the reverse entry and stops.
            Me.IgnoreDup = Me.IgnoreDup & If(IsEmpty(Me.IgnoreDup), "", ",") & riDup.Serialize
            Me.Save()
            Use(New clAddress(DataBlock, riDup)).IgnoreDuplicate(Me.Identifier)
        ElseIf GetIgnoredDuplicates.Contains(riDup) Then
            '' Duplikat im Reportingzustand wird zurückgestellt => 
            Dim objOtherAddressDup As New clAddress(DataBlock, riDup)
            If objOtherAddressDup.GetIgnoredDuplicates.Contains(Me.Identifier) = False Then objOtherAddressDup.IgnoreDuplicate(Me.Identifier)
        End If
    End Sub

    ''' <summary>
    ''' Runs the default FATCA/CRS check for an address with a country (B0808), only when the
    ''' setting is enabled. When the count queries qualify, it branches to the FATCA or CRS check.
    ''' If neither applies but reporting fields are filled, it asks the user whether to clear them.
    ''' The row is changed in memory only and not saved here.
    ''' </summary>
    Public Shared Sub ReportingObligationCheck(oDataBlock As clDataBlock, oRow As clRowData)
        'Standard-Prüfung der Meldepflichten für FATCA/CRS/DAC6
        If Settings.DBProps.UseDefaultReportingObligationCheck.Value Then
            If IsEmpty(oRow.FieldData("B0808").ValueString) = False Then
                ' Selects the distinct values of field 80999 reached from this address through
                ' customers and table BN; the later queries reuse this selection.
                Dim sql1 As New clSQLQueryNew(xtbl.AD.Table)
                sql1.Fields.Add("80999")
                sql1.Distinct = True
                sql1.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
                sql1.From.AddTable(xtbl.BN.Table, JOIN_TYPE.INNER_JOIN)
                sql1.Where.AddSimplePart("B0000", oRow.Key)

                'Anzahl der Beteiligungen mit mindestens zwei Verttrieben ermittlen
                Dim sql2 As New clSQLQueryNew(xtbl.PR.Table)
                ' Counts rows of table PR within that selection whose field 21410 is greater than
                ' 2.
                sql2.Fields.Add(New clSQLQueryNew.clGroupFunctionField("21000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                sql2.Where.Parts.Add(New clSQLQueryNew.clConditionIn("21000", sql1))
                sql2.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oDataBlock.FieldMap("21410").RealFieldName, "2", enClause_Operator.Clause_GreaterThan))

                'Anzahl der Beteiligungen, die an Intermediaries gehen, ermitteln
                Dim sql3 As New clSQLQueryNew(xtbl.PR.Table)
                ' Counts PR rows within the selection whose address, joined through 216B0 and
                ' 21724, has a country different from this one.
                sql3.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("21", "B0", "216B0", "B0000", "21724", "B0999", Nothing, True, False, False, False, False, False))
                sql3.Fields.Add(New clSQLQueryNew.clGroupFunctionField("21000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                sql3.Where.Parts.Add(New clSQLQueryNew.clConditionIn("21000", sql1))
                sql3.Where.AddSimplePart("B0808", oRow.FieldData("B0808").ValueString, enClause_Operator.Clause_NotEqual)

                ' Matches a birth country of exactly "US" or a B0608 value containing "US".
                Dim filter1 As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                filter1.AddSimplePart("B0835", "US")
                filter1.AddSimplePart("B0608", "%US%", enClause_Operator.Clause_Like)

                ' A deep copy is taken so that changing fields and joins does not alter sql1,
                ' which sql2 and sql3 still use.
                Dim sql4 As clSQLQueryNew = sql1.CloneDeep
                sql4.Distinct = False
                sql4.Fields.Clear()
                sql4.Fields.Add(New clSQLQueryNew.clGroupFunctionField("21000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                sql4.From.AddTable(xtbl.PR.Table, JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("21", "80", "21999", "80999", "21999", "80999", Nothing, True, False, False, False, False, False))
                sql4.Where.Parts.Add(filter1)

                ' The integer counts are used as Booleans, so any non-zero count qualifies. The
                ' second PR count must qualify, then the foreign-address count or the US count.
                If oDataBlock.DataEngine.GetIntFromQuery(sql2.GetSQL) Then
                    If oDataBlock.DataEngine.GetIntFromQuery(sql3.GetSQL) OrElse oDataBlock.DataEngine.GetIntFromQuery(sql4.GetSQL) Then
                        ' Loads the country row keyed by this address's country code; its 08805
                        ' field decides the CRS branch.
                        Dim oRowLD As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oRow.FieldData("B0808").ValueString, xtbl.LD.Table), False)

                        ' FATCA takes precedence when the country or birth country passes the US
                        ' check, or when B0608 contains "US". Otherwise CRS applies if the country
                        ' row has a 08805 value. Otherwise the presence of any reporting field
                        ' triggers the question.
                        If clReportingFATCA.CheckTaxCountryUS(oRow.FieldData("B0808").ValueString) OrElse clReportingFATCA.CheckTaxCountryUS(oRow.FieldData("B0835").ValueString) OrElse oRow.FieldData("B0608").ValueString.Contains("US") Then
                            '' FATCA check
                            clReportingFATCA.CheckReportingObligationFATCA(oRow)
                        ElseIf IsNotEmpty(oRowLD.FieldData("08805").ValueString) Then
                            '' CRS check 
                            clReportingCRS.CheckReportingObligationCRS(oRow)
                        ElseIf oRow.FieldData("B0851").ValueDateNullable.HasValue OrElse oRow.FieldData("B0856").ValueIntegerNullable.HasValue OrElse oRow.FieldData("B0857").ValueIntegerNullable.HasValue OrElse oRow.FieldData("B0853").ValueIntegerNullable.HasValue OrElse IsNotEmpty(oRow.FieldData("B0854").ValueString) Then
                            ' A result of 1000 stands for the first button, "clear fields and
                            ' save"; only then are the five reporting fields set to Nothing on the
                            ' row.
                            If ShowInfo(Nothing, _T("Speichen der Adressdaten"), _T("Es wurde ein nicht meldepflichtiges Land erfasst. Trotzdem sind Daten zur Meldepflicht erfasst. Soll trotzdem gespeichert werden oder sollen die Felder geleert werden?"), Nothing, Nothing, {_T("Felder leeren und speichern"), _T("Nur speichern")}) = 1000 Then

                                oRow.SetFieldData("B0851", Nothing)
                                oRow.SetFieldData("B0856", Nothing)
                                oRow.SetFieldData("B0857", Nothing)
                                oRow.SetFieldData("B0853", Nothing)
                                oRow.SetFieldData("B0854", Nothing)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Class
