' Models a mandator record whose attribute-mapped properties are bound by field ID, and turns it
' into a product, renames it, or exposes its address row. The address row is loaded or created
' once and then cached, so every later read and write during a rename goes to the same row object.
' A rename runs in order: dialog, address update, protocol row, reference row, then the record-ID
' change and reselection. A second, serializable class builds the per-key allowed-mandator lists
' from any table with such a field, filters them by a UID and round-trips them through
' Windows-1252 XML.
Option Explicit On

Imports eAgentur.xtbl
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports eAgentur.Net.Tools

Partial Public Class clMandator
    Inherits clRowObjectsBase

	''' <summary>
	''' Backing cache for Address; stays Nothing until Address is first read.
	''' </summary>
	Private rdAddress As clRowData

	Public Overrides ReadOnly Property TableID As String
		Get
			' Every FieldID on this class, and the "H0" written in AlterMandator's reference row,
			' uses this same table prefix.
			Return "H0"
		End Get
	End Property

	Public Sub New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

	Public Sub New(oDataBlock As clDataBlock, strMandator As String)
        ' Wraps the mandator name as the row key on the MO table, so the base class resolves the
        ' row by that name.
        MyBase.New(oDataBlock, New clRowIdentifier(strMandator, xtbl.MO.Table))
    End Sub

	Public Sub New(oDataBlock As clDataBlock, rdRow As clRowData)
		MyBase.New(oDataBlock, rdRow)
    End Sub

	<FieldID("H0821")>
	Public Property AccountingClient As String
	<FieldID("H06B0")>
	Public Property AddressID As String
	<FieldID("H0803")>
	Public Property BaFinID As String
	<FieldID("H0822")>
	Public Property BBkAssetType As String
	<FieldID("H0815")>
	Public Property BBkCompanyNr As String
	<FieldID("H0807")>
	Public Property BBkFundType As String
	<FieldID("H0802")>
	Public Property BBkID As String
	<FieldID("H0809")>
	Public Property BBkIncomeType As String
	<FieldID("H0808")>
	Public Property BBkInvestmentObjective As String
	<FieldID("H0813")>
	Public Property BZStNumber As String
	<FieldID("H0818")>
	Public Property Category As String
	<FieldID("H0824")>
	Public Property Comment As String
	<FieldID("H0801")>
	Public Property Designation As String
	<FieldID("H0825")>
	Public Property DontSynchronize As Boolean
	<FieldID("H0816")>
	Public Property EndOfTerm As Date
	<FieldID("H0814")>
	Public Property GIIN As String
	<FieldID("H0819")>
	Public Property Image As Byte()
	<FieldID("H0820")>
	Public Property ImageType As String
	<FieldID("H0608")>
	Public Property LegalBasis As String
	<FieldID("H0804")>
	Public Property LegalEntityID As String
	<FieldID("H0810")>
	Public Property MinHoldingPeriod As Integer
	<FieldID("H0811")>
	Public Property Notation As String
	<FieldID("H0806")>
	Public Property OrganizationalForm As String
	<FieldID("H0621")>
	Public Property Product As String
	<FieldID("H0805")>
	Public Property Registration As Date
	<FieldID("H0817")>
	Public Property Type As String
	<FieldID("H0823")>
	Public Property UsageType As String
	<FieldID("H0812")>
	Public Property ValueGuaranteed As Boolean
	<FieldID("H0664")>
	Public Property Currency As String
	<FieldID("H0724")>
	Public Property Vertrieb As String

	''' <summary>
	''' Lazily yields the address row and caches it, so repeated reads return the same object and
	''' edits made through it are not lost. With an AddressID set, the row is queried from the AD
	''' table. Without one, a new row of kind enOther is obtained instead; the getter itself never
	''' saves it.
	''' </summary>
	Public ReadOnly Property Address As clRowData
		Get
			If (Not Me.rdAddress Is Nothing) Then
				Return Me.rdAddress
			End If

			If IsNotEmpty(Me.AddressID) Then
				Me.rdAddress = Me.DataBlock.QueryRow(New clRowIdentifier(Me.AddressID, AD.Table), False)
			Else
				Me.rdAddress = clAddress.GetNewAddressRow(Me.DataBlock, clAddress.enAddressArt.enOther, True)
			End If
			Return Me.rdAddress
		End Get
	End Property


    ''' <summary>
    ''' Gets a new fonds object from a given mandator record. If there is already 
    ''' A product with the same id, it will prompt.
    ''' </summary>
    Public Function NewProductFromMandator(Optional bIgnoreDuplicate As Boolean = False) As clFonds
        ' The prompt appears only when a product already matches and bIgnoreDuplicate is False;
        ' passing True skips the lookup result and always builds the object.
        If (GetDependentProduct() IsNot Nothing AndAlso Not bIgnoreDuplicate) Then
            ' Any dialog result other than 1000 cancels, logs the skipped transfer and returns
            ' Nothing.
            If ShowInfo(GetRunningMainForm(), _T("", Nothing), _T("", Nothing), Nothing, Nothing, {"Datensatz anlegen", "abbrechen"}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) <> 1000 Then
                TraceInfo(_TF("Überführung von Mandanten {0} in Produkt übersprungen.", Me.Key))
                Return Nothing
            End If
        End If

        ' The new product reuses this mandator's key as its own and copies the mapped attributes
        ' one to one, for example BBkCompanyNr into BBkFirmenNr and Designation into
        ' ProductNameLong.
        Return New clFonds(Me.DataBlock, Me.Key) With {
            .AddressID = Me.AddressID,
            .BaFinID = Me.BaFinID,
            .BBkFirmenNr = Me.BBkCompanyNr,
            .Produktkategorie = Me.Category,
            .BundesbankID = Me.BBkID,
            .BBkErtragsArt = Me.BBkIncomeType,
            .BBkFondsTyp = Me.BBkFundType,
            .MindestHalteDauer = Me.MinHoldingPeriod,
            .BBkAnlageZiel = Me.BBkInvestmentObjective,
            .Notierung = Me.Notation,
            .ProductNameLong = Me.Designation,
            .Wertgesichert = Me.ValueGuaranteed
        }
    End Function

    ''' <summary>
    ''' Queries for existing Products as conversion results
    ''' </summary>
    Public Function GetDependentProduct() As clRowData
        ' Looks for the first PR row whose field 21000 equals this mandator's Product value; the
        ' result is Nothing when no row matches.
        Dim oQuery As New clSQLQueryNew(PR.Table, enSqlFlags.None)
        oQuery.Where.AddSimplePart("21000", Me.Product, enClause_Operator.Clause_Equals)
        Return oQuery.GetFirstRowData(Me.DataBlock)
    End Function

    Public Sub AlterMandator()
        Dim oForm As New frmCustomFormDialog(Me.DataBlock, "Mandator_ChangeData", _T("", Nothing), "", True, False, Nothing, False, False)
        Dim strNewMandator As String

        ' Only an OK result continues; any other result shows a notice and leaves the method
        ' before any data is written.
        If oForm.ShowAndFill(Me.Identifier, True, Nothing, GetRunningMainForm()) = DialogResult.OK Then
            strNewMandator = MakeText(oForm.GetControlData()("txtMandatorID"))
            For Each fldData As clRowData.clFieldData In oForm.GetFieldData()
                ' Only form fields belonging to table B0 are copied onto the cached address row;
                ' the rest are persisted by oForm.Save.
                If fldData.Field.TableID = "B0" Then
                    Me.Address.SetFieldData(fldData)
                End If
            Next fldData
            oForm.Save(Nothing)
            Me.Address.Save(Me.DataBlock, Nothing, Nothing)
        Else
            ShowInfo(_T("", Nothing), _T("", Nothing))
            Return
        End If

        ' Spaces are trimmed before comparing, so an ID that differs only by surrounding spaces
        ' counts as unchanged and skips the rename.
        strNewMandator = strNewMandator.Trim(" "c)

        If Not IsEmpty(strNewMandator) AndAlso Me.Key <> strNewMandator Then
            Dim strPreviously As String

            ' The stored B0890 value and the current key are passed to Coalesce in that order,
            ' giving the previous-names chain to extend.
            strPreviously = Coalesce(Of String)({Me.Address.FieldData("B0890", Nothing).ValueString, Me.Key})

            ' Prepends the new name to that chain: renaming key A to B while Coalesce yields A
            ' stores "B,A".
            Me.Address.SetFieldData("B0890", strNewMandator & "," & strPreviously, False)
            ' Appends a dated line to the existing B0827 text rather than overwriting it.
            Me.Address.SetFieldData("B0827", Me.Address.FieldData("B0827", Nothing).ValueString & vbCrLf & CStr(Date.Today) & ": Änderung Mandantenname " & strPreviously & " -> " & strNewMandator, False)
            Me.Address.Save(Me.DataBlock, Nothing, Nothing)

            ' Writes a protocol entry for the rename into the EE table; it must be saved before
            ' the reference row below, which needs its key.
            Dim rdProtokoll As clRowData = clRowData.GetRowForAddNew(Me.DataBlock, EE.Table, Nothing)
            rdProtokoll.SetFieldData("7K800", "Meldung", False)
            rdProtokoll.SetFieldData("7K804", "Namensänderung", False)
            rdProtokoll.SetFieldData("7K805", MakeText(Date.Today) & ": Änderung Mandantenname " & strPreviously & " -> " & strNewMandator, False)
            rdProtokoll.SetFieldData("7K806", MakeText(Date.Today), False)
            rdProtokoll.Save(Me.DataBlock, Nothing, Nothing)

            ' Links the protocol entry to the new mandator name, the H0 table and the MO table's
            ' default owner through rdProtokoll.Key.
            Dim rdRef As clRowData = clRowData.GetRowForAddNew(Me.DataBlock, ER.Table, Nothing)
            rdRef.SetFieldData("7L801", strNewMandator, False)
            rdRef.SetFieldData("7L800", "H0", False)
            rdRef.SetFieldData("7L802", xtbl.MO.Table.DefaultOwner(), False)
            rdRef.SetFieldData("7L67K", rdProtokoll.Key, False)
            rdRef.Save(Me.DataBlock, Nothing, Nothing)

            Using frmIndeterminatedProgress.Show(GetRunningMainForm())
                ' The record ID changes only after the address, protocol and reference rows are
                ' saved; the Using block closes the progress window even if the change throws.
                clDataEngine.ChangeRecordID(Me.DataBlock, Me.Row, New clRowIdentifier(strNewMandator, xtbl.MO.Table), Nothing)
            End Using
        End If

        ShowInfo(_T("", Nothing), _T("", Nothing))
        ' Reselects the record in the data explorer under the ID taken from the dialog.
        GetRunningMainForm().DataExplorer.SelectItemNoThrow(New clRowIdentifier(strNewMandator, MO.Table), False)
    End Sub

End Class

#Region "The Mandator config class required for API syncronization"
<Serializable, XmlTypeAttribute(TypeName:="mandatorconfig")>
Public Class clMandatorConfiguration
    <XmlAttributeAttribute(AttributeName:="version")>
    Public Property Version As Integer

    <XmlElementAttribute(ElementName:="entity")>
    Public Property Entity As String

    <XmlElementAttribute(ElementName:="uid")>
    Public Property UID As String

    <XmlArray("configs")>
    <XmlArrayItem("config")>
    Public Property Configs As clMandatorConfigurationElement()

    Public Sub New()
        Me.Version = 1
        Me.Configs = {}
        Me.UID = Settings.UID
    End Sub

    ''' <summary>
    ''' Builds one element per row of the given table whose allowed-mandators field is not empty.
    ''' Tables 2A and 21 use fixed field IDs; any other table looks up a field named from its token
    ''' plus "_AllowedMandators", and a failed lookup throws.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oTable As mdFieldmap.TableMap.Entry)
        Me.Version = 1
        Me.Entity = oTable.Entity
        Me.UID = Settings.UID

        Dim fDef As mdFieldmap.FieldMap.Entry
        Select Case oTable.TableID
            Case "2A"
                fDef = FieldMap.Item("2A809")
            Case "21"
                fDef = FieldMap.Item("21406")
            Case Else
                fDef = FieldMap.FieldbyRealName(oTable.Token & "_AllowedMandators")
        End Select

        If fDef Is Nothing Then
            Throw New mimevel.common.Exceptions.MimevelException($"Table {oTable.SQLTableName} does not contain the AllowedMandators field.")
        End If

        ' Selects only the key and the allowed-mandators field, skips rows where that field is
        ' empty and sorts on the key field.
        Dim oQuery As New clSQLQueryNew(oTable, enSqlFlags.None)
        oQuery.Fields.Add(oTable.KeyField)
        oQuery.Fields.Add(fDef)
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(fDef))
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(oTable.KeyField, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

        Dim arrData As Object(,) = oDataBlock.GetDataEngine().GetListFromQuery(oQuery, False, False, Nothing, True, -1)
        Dim lstConfigs As List(Of clMandatorConfigurationElement) = New List(Of clMandatorConfigurationElement)

        ' A Nothing result leaves Configs as an empty array instead of Nothing.
        If arrData IsNot Nothing Then
            For index As Integer = 0 To arrData.GetUpperBound(0)
                ' Column 0 is the key and column 1 the comma list; StringSplitOptions.None keeps
                ' empty parts, so "A,,B" yields {"A", "", "B"}.
                lstConfigs.Add(New clMandatorConfigurationElement(MakeText(arrData(index, 0)), MakeText(arrData(index, 1)).Split(",", StringSplitOptions.None)))
            Next
        End If

        Me.Configs = lstConfigs.ToArray()
    End Sub

    ''' <summary>
    ''' Returns the keys visible to strUID: an element with an empty mandator array counts as open
    ''' to everyone, otherwise the UID must equal one entry exactly. Elements {k1: [], k2: [U1], k3:
    ''' [U2]} give [k1, k2] for U1.
    ''' </summary>
    Public Function MandatorElements(strUID As String) As List(Of String)
        Dim lstVisibleConfigs As List(Of String) = New List(Of String)

        If Me.Configs.Length = 0 Then
            Return lstVisibleConfigs
        End If

        For Each oConfig As clMandatorConfigurationElement In Me.Configs
            If oConfig.Mandator.Length = 0 OrElse oConfig.Mandator.Contains(strUID) Then
                lstVisibleConfigs.Add(oConfig.Key)
            End If
        Next

        Return lstVisibleConfigs
    End Function

    ''' <summary>
    ''' Exact complement of MandatorElements: only restricted elements that lack strUID, so the same
    ''' example gives [k3] for U1.
    ''' </summary>
    Public Function UnAllowedMandatorElements(strUID As String) As List(Of String)
        Dim lstVisibleConfigs As List(Of String) = New List(Of String)

        If Me.Configs.Length = 0 Then
            Return lstVisibleConfigs
        End If

        For Each oConfig As clMandatorConfigurationElement In Me.Configs
            If oConfig.Mandator.Length > 0 AndAlso Not oConfig.Mandator.Contains(strUID) Then
                lstVisibleConfigs.Add(oConfig.Key)
            End If
        Next

        Return lstVisibleConfigs
    End Function

    ''' <summary>
    ''' Writes indented XML in code page 1252 and returns it decoded with that same encoding. The
    ''' empty namespace pair keeps the default xsi and xsd declarations out of the root element. The
    ''' XML declaration is written by hand as a processing instruction so that it names Windows-1252
    ''' and standalone.
    ''' </summary>
    Public Shared Function ToXML(oConfig As clMandatorConfiguration) As String

        Dim oSettings As Xml.XmlWriterSettings = New Xml.XmlWriterSettings()
        Dim myEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        Dim mySerializer As Xml.Serialization.XmlSerializer = GetSerializer()
        Dim myNs As Xml.Serialization.XmlSerializerNamespaces = New Xml.Serialization.XmlSerializerNamespaces()

        oSettings.Encoding = myEncoding
        oSettings.Indent = True
        Using myStream As System.IO.MemoryStream = New System.IO.MemoryStream()
            Using myWriter As Xml.XmlWriter = Xml.XmlWriter.Create(myStream, oSettings)

                myNs.Add("", "")

                myWriter.WriteProcessingInstruction(
                    "xml",
                    "version=""1.0"" encoding=""Windows-1252"" standalone=""yes""")

                mySerializer.Serialize(myWriter, oConfig, myNs)
                Return myEncoding.GetString(myStream.ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Malformed XML surfaces as InvalidOperationException; it is logged and replaced by a default
    ''' configuration with version 1, no configs and the current Settings.UID, so callers never
    ''' receive Nothing from this path.
    ''' </summary>
    Public Shared Function FromXML(strXML As String) As clMandatorConfiguration
        Dim oMySerializer As Xml.Serialization.XmlSerializer = GetSerializer()

        Try
            Return CType(oMySerializer.Deserialize(New clXmlStringReader(strXML)), clMandatorConfiguration)
        Catch ex As InvalidOperationException
            LogException("Set MimevelOnlineAPIConfiguration", ex)
            Return New clMandatorConfiguration()
        End Try
    End Function

    ''' <summary>
    ''' Both ToXML and FromXML use this cached serializer, so both directions share the
    ''' "mandatorconfig" root and the registered element type.
    ''' </summary>
    Private Shared Function GetSerializer() As Xml.Serialization.XmlSerializer
        Return GetCachedXmlSerializer(
            GetType(clMandatorConfiguration),
            Nothing,
            {GetType(clMandatorConfigurationElement)},
            New Xml.Serialization.XmlRootAttribute("mandatorconfig"),
            Nothing,
            Nothing
            )
    End Function

    ''' <summary>
    ''' Pairs a record key with the mandators allowed to see it; each entry of Mandator serializes
    ''' as a repeated "mandator" element.
    ''' </summary>
    <XmlTypeAttribute(TypeName:="configelement")>
    Public Class clMandatorConfigurationElement
        <XmlAttributeAttribute(AttributeName:="key")>
        Public Property Key As String

        <XmlElementAttribute(ElementName:="mandator")>
        Public Property Mandator As String()

        ''' <summary>
        ''' A public parameterless constructor is required by XmlSerializer to create instances
        ''' during FromXML.
        ''' </summary>
        Public Sub New()
            'noop
        End Sub

        Public Sub New(strKey As String, arrMandators As String())
            Me.Key = strKey
            Me.Mandator = arrMandators
        End Sub

    End Class
End Class
#End Region
