' Holds the state of one print or export job: the output target (a printer or file export named by
' prefixed string constants), the sender, the recipient and their address, locale and language,
' the archive manager, e-mail fields, and a status that raises StatusChanged whenever it changes.
' Setting Recipient does most of the work. It derives an object row and a person, builds an
' address and locale, calls OnSelectReport, which may replace Report, and picks how to create the
' Archive from the recipient's table ID. FindObject reads ReportData.ArchiveTableId, so ReportData
' should be set before Recipient. The Output setter passes printer names containing "*" to
' SearchPrinter.
Imports eAgentur.xtbl
Imports eAgentur.ExtensionMethods
Imports mdReport
Imports mimevel.XPDB
Imports gpws4Meldewesen
Imports mimevel.crypto
Imports mimevel.common.Exceptions
Imports eAgentur.Documents

<Serializable>
Partial Public Class clPrintJob
	Inherits clManagedClassWithIdentifier


#Region "Member"

#Region "Print Job: Options depending on type of output print job sends to"

	''' <summary>
	''' Every export option shares this prefix, so callers can tell file outputs from printer
	''' outputs with StartsWith; for example, PDFExport is "Datei: PDF Export".
	''' </summary>
	Public Const ExportPrefix As String = "Datei: "
	Public Const PDFExport As String = ExportPrefix & "PDF Export"
	Public Const WordExport As String = ExportPrefix & "Word Export"
	Public Const ExcelExport As String = ExportPrefix & "Excel Export"
	Public Const TIFFExport As String = ExportPrefix & "TIFF Export"
	Public Const UploadExport As String = ExportPrefix & "eService Upload"
	Public Const InboxMessage As String = ExportPrefix & "Portalnachricht"
	Public Const EmailExport As String = ExportPrefix & "E-Mail Versand"
	Public Const OutlookExport As String = ExportPrefix & "E-Mail Outlook"
	Public Const WunschversandExport As String = ExportPrefix & "Wunschversand"
	Public Const HTMLExport As String = ExportPrefix & "HTML Export"
	Public Const StandardExport As String = ExportPrefix & "Exportformat"

	''' <summary>
	''' SelectPrinter and Standarddrucker start with the same text as PrinterPrefix, so a
	''' StartsWith(PrinterPrefix) test, such as the one in Output, matches them too.
	''' </summary>
	Public Const SelectPrinter As String = "Drucker: Auswahldialog"
	Public Const Standarddrucker As String = "Drucker: Standarddrucker"
	Public Const PrinterPrefix As String = "Drucker: "

	Public Const EBriefVersandDruck As String = PrinterPrefix & "Briefversand"
	Public Const Sammeldrucker As String = PrinterPrefix & "Sammeln"
	Public Const Aufbewahren As String = PrinterPrefix & "Aufbewahren"

	Public Const OverrideEMailTo As String = "OVERRIDE_EMAIL_TO"

	''' <summary>
	''' A fixed subset of outputs for web use; it leaves out UploadExport, InboxMessage,
	''' OutlookExport, WunschversandExport, StandardExport, SelectPrinter and Standarddrucker.
	''' </summary>
	Public Shared ReadOnly WebAllowedOutputMethods() As String = New String() {PDFExport, WordExport, ExcelExport, TIFFExport,
																				EmailExport, HTMLExport, EBriefVersandDruck, Sammeldrucker, Aufbewahren}

	Friend ReportMassActionSource As clPrintJobSource = Nothing

#End Region 'Print Job: Options depending on type of output

	Private Shared mgDefaultLanguage As String = "de"
	Private Shared patchArchiveInfoIntoMailExceptionAlreadyShown As Boolean = False
	Private Shared PrintersData As New clDataEngine.clGetListData

	Friend strMassActionRunID As String = ""
	''' <summary>
	''' The setter ignores Nothing and empty values, so once a run ID is set it can be replaced but
	''' never cleared.
	''' </summary>
	Public Property MassActionRunID As String
		Get
			Return strMassActionRunID
		End Get
		Friend Set
			If Not String.IsNullOrEmpty(Value) Then
				strMassActionRunID = Value
			End If
		End Set
	End Property

	Public WarningMessage As String = Nothing


	Public Property AdditionalResults As New List(Of IReport)

	Private moPrintedSpoolEntry As clRowIdentifier
	Friend ReadOnly Property PrintedSpoolEntry As clRowIdentifier
		Get
			Return moPrintedSpoolEntry
		End Get
	End Property

	''' <summary>
	''' The letter recipient's country wins when that address exists and has a non-empty identifier;
	''' otherwise the recipient address's country is used, and "" is returned instead of Nothing
	''' when neither supplies one.
	''' </summary>
	Public ReadOnly Property RecipientCountry As String
		Get
			Dim country As String = If(LetterRecipientAddress IsNot Nothing AndAlso Not LetterRecipientAddress.Identifier.IsEmpty(), LetterRecipientAddress.Land, RecipientAddress?.Land)
			Return Coalesce(country, "")
		End Get
	End Property

	Private _PageCount As Integer
	Public Property PageCount As Integer
		Get
			Return _PageCount
		End Get
		Set(value As Integer)
			_PageCount = value
		End Set
	End Property

	''' <summary>
	''' If the ID is valid but its row is still in the enPreparedForAdding state, no stored report
	''' exists for it, so the constructor throws instead of building a job on a new, empty row.
	''' </summary>
	Public Sub New(DataBlock As clDataBlock, oReportID As clRowIdentifier)
		MyBase.New(DataBlock)
		Identifier = oReportID.Clone()
		ReportData = New clReportData(DataBlock, oReportID)
		If IsValidIdentifier(oReportID) AndAlso ReportData.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
			Throw New MimevelException("Der Bericht mit der ID " & oReportID.Key & " konnte nicht gefunden werden")
		End If
		Status = enPrintJobStatus.enInit
	End Sub

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock)
		Status = enPrintJobStatus.enInit
	End Sub

	''' <summary>
	''' Gives the job empty report data rather than Nothing; FindObject only consults ArchiveTableId
	''' when ReportData is not Nothing.
	''' </summary>
	Friend Shared Function CreateEmpty(DataBlock As clDataBlock) As clPrintJob
		Return New clPrintJob(DataBlock) With {.ReportData = clReportData.CreateEmpty()}
	End Function

	Private mstrOutput As String
	''' <summary>
	''' A printer output containing "*" is passed as a whole to SearchPrinter; when that returns
	''' Nothing or "", the raw value, asterisk included, stays as the output.
	''' </summary>
	Public Property Output As String
		Get
			Return mstrOutput
		End Get
		Set(value As String)
			mstrOutput = value
			If Not String.IsNullOrEmpty(mstrOutput) AndAlso mstrOutput.StartsWith(PrinterPrefix) AndAlso mstrOutput.Contains("*") Then
				Dim foundPrinter As String = SearchPrinter(mstrOutput)
				If Not String.IsNullOrEmpty(foundPrinter) Then
					mstrOutput = foundPrinter
				End If
			End If
		End Set
	End Property


	''' <summary>True, wenn die Datei hochgeladen werden soll (z.B. als Speicherort)</summary>
	Public UploadFile As Boolean = False

	''' <summary>Gibt das Hochladedatum der Datei an</summary>
	Public UploadDate As Date = Date.MinValue

	''' <summary>Die ID der Upload Datei</summary>
	Public UploadID As String = ""

	Public Uploaded As Object


	Public Suffix As String


#Region "permissions"

	Private _AllowDistributionLockOverride As Boolean = False
	''' <summary>
	''' Gibt an, wenn ein Druckauftrag mit Steuer- oder Verteilsperren versehen ist. 
	''' Entspricht dabei dem Flag WithBlockings im Drucker-Dialog
	''' </summary>
	Public Property AllowDistributionLockOverride As Boolean
		Get
			Return _AllowDistributionLockOverride
		End Get
		Set(value As Boolean)
			_AllowDistributionLockOverride = value
		End Set
	End Property


	''' <summary>
	''' With the override off, a true B0889 flag on the recipient address decides first; otherwise
	''' the letter recipient's flag decides. If the recipient flag is false and there is no letter
	''' recipient, the result is False.
	''' </summary>
	Friend ReadOnly Property Versandsperre As Boolean
		Get
			If Not AllowDistributionLockOverride Then
				If RecipientAddress IsNot Nothing AndAlso RecipientAddress.GetFieldData("B0889").ValueBoolean Then
					Return True
				ElseIf LetterRecipientAddress IsNot Nothing Then
					Return LetterRecipientAddress.GetFieldData("B0889").ValueBoolean
				Else
					Return False
				End If
			Else
				Return False
			End If
		End Get
	End Property

#End Region 'permissions

	Private mridSender As clRowIdentifier = Nothing
	''' <summary>
	''' Assigning Nothing throws only when a sender is already set, so an unset sender may be
	''' "cleared" again; a non-null value must point to table 21, 23, 24 or 2A.
	''' </summary>
	Public Property Sender As clRowIdentifier
		Get
			Return mridSender
		End Get
		Set(value As clRowIdentifier)
			If value Is Nothing AndAlso mridSender IsNot Nothing Then
				Throw New clLocalizedException("clPrintJob.Sender darf nicht gelöscht werden")

			End If

			If value IsNot Nothing Then
				If Not value.TableID.IsAnyOf({"21", "24", "23", "2A"}) Then
					Throw New clLocalizedException("clPrintJob.Sender darf nur auf Tabelle 21, 23, 24 oder 2A zeigen")
				End If
			End If

			mridSender = value
		End Set
	End Property



	Private _LetterReason As String = Nothing
	Public Property LetterReason() As String
		Get
			Return _LetterReason
		End Get
		Set
			_LetterReason = Value
		End Set
	End Property

	Private moRecipient As clRowIdentifier = Nothing
	''' <summary>
	''' Base recipient of print job
	''' </summary>
	Public Property Recipient As clRowIdentifier
		Get
			Return moRecipient
		End Get
		Set
			moRecipient = Value

			If Value IsNot Nothing Then
				Dim objectGuess = FindObject(Value)
				If RecipientPerson Is Nothing AndAlso objectGuess IsNot Nothing Then 'bemüht zu liefern
					RecipientPerson = FindPerson(objectGuess)
				End If

				' The address is built only for person-table rows; its B0408 field becomes the
				' Locale, falling back to "de-DE" when empty.
				If RecipientAddress Is Nothing AndAlso RecipientPerson IsNot Nothing AndAlso RecipientPerson.TableID.IsAnyOf(mdGlobals.TableMap.PersonTables) Then
					RecipientAddress = New clAddress(DataBlock, DataBlock.GetRow(RecipientPerson))
					Locale = Coalesce(RecipientAddress.GetFieldData("B0408").ValueString, "de-DE")
				End If

				' A Nothing result skips report selection entirely and goes straight to archive
				' creation.
				Dim result = OnSelectReport()
				If result IsNot Nothing Then
					If result.SelectedReport IsNot Nothing Then
						Report = result.SelectedReport
					End If
					' If the result is optional for attachments, the property exits before the
					' archive step and Archive stays unchanged. Otherwise a non-empty message
					' aborts the assignment with an exception, even though the recipient has
					' already been stored.
					If Not result.IsOptionalForAttachments Then
						If IsNotEmpty(result.Message) Then
							Throw New MimevelException(result.Message)
						End If
					Else
						Exit Property
					End If

				End If

				If Archive Is Nothing Then
					' Event tables, 80 and B0 anchor the archive on the recipient itself, 45 on
					' its person, and anything else on the guessed object. For 7Q and 7K the
					' anchors are looked up by query. Other tables without an object leave Archive
					' as Nothing.
					If Value.TableID.IsAnyOf(mdGlobals.TableMap.EventTables) Then
						Archive = New clArchiveManager(DataBlock, Value)
					ElseIf Value.TableID = "45" Then
						Archive = New clArchiveManager(DataBlock, FindPerson(Value))
					ElseIf Value.TableID.IsAnyOf({"80", "B0"}) Then
						Archive = New clArchiveManager(DataBlock, Value)
					ElseIf objectGuess IsNot Nothing Then
						Archive = New clArchiveManager(DataBlock, objectGuess)
					Else
						If Value.TableID = "7Q" Then
							' Joins the three tables to read the first matching 7L and 7K keys for
							' this 7Q key, and passes both with the original ID, all under the
							' recipient's owner.
							Dim qcm As New clSQLQueryNew(EE.Table)
							qcm.From.AddTable(ER.Table, JOIN_TYPE.INNER_JOIN)
							qcm.From.AddTable(FI.Table, JOIN_TYPE.INNER_JOIN)
							qcm.Fields.Add("7L000")
							qcm.Fields.Add("7K000")
							qcm.Where.AddSimplePart("7Q000", Value.Key)
							qcm.MaxRecords = 1
							Dim FirstOne = qcm.GetFirstRowData(DataBlock)
							Dim Liege = New clRowIdentifier(FirstOne.RawData(0), Value.Owner, "7L")
							Dim Unternehmen = New clRowIdentifier(FirstOne.RawData(1), Value.Owner, "7K")
							Archive = New clArchiveManager(DataBlock, Liege, Unternehmen, Value)
						ElseIf Value.TableID = "7K" Then
							' For a 7K recipient, reads a single 7L key by query and anchors the
							' archive on that row.
							Dim qcm As New clSQLQueryNew(eAgentur.xtbl.ER.Table)
							qcm.From.AddTable(EE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
							qcm.Fields.Add("7L000")
							qcm.Where.AddSimplePart("7K000", Value.Key)
							qcm.MaxRecords = 1
							Archive = New clArchiveManager(DataBlock, New clRowIdentifier(DataBlock.DataEngine.GetValueFromQuery(qcm.GetSQL, False), Value.Owner, "7L"))
						ElseIf Value.TableID = "7L" Then
							Archive = New clArchiveManager(DataBlock, Value)
						End If
					End If

				End If
			End If
		End Set
	End Property

	''' <summary>
	''' The first block only uses its result to call DataBlock.GetRow and does not return it. The
	''' second block reads the fields &lt;table&gt;000 and &lt;table&gt;999 from the DataBlock; for
	''' archive table "10" these are "10000" and "10999". It returns that ID if it resolves or
	''' exists, and otherwise searches the recipient's foreign keys.
	''' </summary>
	Private Function FindObject(value As clRowIdentifier) As clRowIdentifier
		Dim strReportArchiveTableId As String = ""
		If ReportData IsNot Nothing Then
			strReportArchiveTableId = ReportData.ArchiveTableId
			If strReportArchiveTableId.IsAnyOf({"10", "50", "46", "80"}) Then
				Dim rid As clRowIdentifier = FindObjectInternal(value, strReportArchiveTableId)
				If rid IsNot Nothing Then
					DataBlock.GetRow(rid)
				End If
			End If
		End If

		If Not String.IsNullOrWhiteSpace(strReportArchiveTableId) Then
			Dim maptableinfo As mdFieldmap.TableMap.Entry = Nothing
			If DataBlock.TableMap.TryGetValue(strReportArchiveTableId, maptableinfo) Then
				Dim MandantPrefix = MakeText(DataBlock.GetFieldData(strReportArchiveTableId & "999"))
				Dim weAreLucky = MakeText(DataBlock.GetFieldData(strReportArchiveTableId & "000"))
				If IsNotEmpty(weAreLucky) Then
					Dim rid As New clRowIdentifier(weAreLucky, MandantPrefix, maptableinfo)
					' Prefers an object derived from the built ID; the built ID itself is returned
					' only when CheckIDExists confirms it.
					Dim rid2 = FindObjectInternal(rid, strReportArchiveTableId)
					If rid2 IsNot Nothing Then
						Return rid2
					ElseIf DataBlock.GetDataEngine.CheckIDExists(rid) Then
						Return rid
					End If
				Else
					Dim fr = FindObjectForForeignTable(value, strReportArchiveTableId)
					If fr IsNot Nothing Then
						Return fr
					End If
				End If
			End If
		End If

		' Fallback when nothing above matched: resolve from the recipient alone, with no archive
		' table hint.
		Return FindObjectInternal(value, "")
	End Function

	''' <summary>
	''' Object tables, B0 and 45 are returned unchanged. Table 80 maps to a KU row through its 80000
	''' field. Table 7D is resolved by the archive table hint, then through its 7C contract row.
	''' Everything else goes to the foreign-key search.
	''' </summary>
	Private Function FindObjectInternal(value As clRowIdentifier, strReportArchiveTableId As String) As clRowIdentifier
		If value.TableID.IsAnyOf(mdGlobals.TableMap.ObjectTables) Then
			Return value
		ElseIf value.TableID = "B0" Then
			Return value
		ElseIf value.TableID = "45" Then
			Return value
		End If
		Dim fd As clRowData.clFieldData

		Dim row = Me.DataBlock.GetRow(value)

		If value.TableID = "80" Then
			fd = row.FieldData(mdGlobals.FieldMap("80000"))
			Return New clRowIdentifier(fd.Text, KU.Table.DefaultOwner, KU.Table)
		ElseIf value.TableID = "7D" Then
			'Feld 7D610 ist zugleich 10 und 80 in VGE, dies erzeugt unschöne Konstellation bei einem geschachtelten Verweis
			If strReportArchiveTableId = "10" Then
				fd = row.FieldData("7D610")
				If IsNotEmpty(fd.Text) Then
					fd = row.FieldData("7D610")
					Dim radead = New clRowIdentifier(fd.Text, row.Owner, "10")
					Return radead
				End If
			End If

			If strReportArchiveTableId = "50" Then
				fd = row.FieldData("50000")
				If IsNotEmpty(fd.Text) Then
					fd = row.FieldData("50000")
					Dim radead = New clRowIdentifier(fd.Text, row.Owner, "50")
					Return radead
				End If

			End If

			If strReportArchiveTableId = "13" Then
				fd = row.FieldData("13000")
				If IsNotEmpty(fd.Text) Then
					fd = row.FieldData("13000")
					Dim radead = New clRowIdentifier(fd.Text, row.Owner, "13")
					Return radead
				End If

			End If

			If strReportArchiveTableId = "B0" Then
				fd = row.FieldData("B0000")
				If IsNotEmpty(fd.Text) Then
					fd = row.FieldData("B0000")
					Dim radead = New clRowIdentifier(fd.Text, row.Owner, "B0")
					Return radead
				End If

			End If


			' Without a matching hint, a filled 7D610 becomes an "80" identifier. Its owner is the
			' 7C621 value of the 7C row that 7D67C points to, and it is returned only when that
			' owner is not empty.
			fd = row.FieldData("7D610")
			If IsNotEmpty(fd.Text) Then
				fd = DataBlock.GetRow(row.FieldData("7D67C").ValueString, value.Owner, "7C", False).FieldData("7C621")
				Dim KuVId As String = fd.ValueString
				If IsNotEmpty(KuVId) Then
					fd = row.FieldData("7D610")
					Dim radead As New clRowIdentifier(fd.Text, KuVId, "80")
					Return radead
				End If
			End If
		End If
		Return FindObjectForForeignTable(value, strReportArchiveTableId)
	End Function

	''' <summary>
	''' Tries the hinted table first, then 20, 10, 50, 13 and 11, skipping a blank hint. For
	''' recipient table "7D" and entry "20", it reads field "7D620" for the key and "7D720", if
	''' mapped, for the owner; otherwise the row's owner is used. The first non-empty key wins, and
	''' the result is Nothing if none is found.
	''' </summary>
	Private Function FindObjectForForeignTable(value As clRowIdentifier, strReportArchiveTableId As String) As clRowIdentifier
		Dim row = Me.DataBlock.GetRow(value)
		For Each entry In {strReportArchiveTableId, "20", "10", "50", "13", "11"}
			If String.IsNullOrWhiteSpace(entry) Then Continue For
			Dim fieldMapInfo As mdFieldmap.FieldMap.Entry = Nothing

			If DataBlock.FieldMap.TryGetValue(value.TableID & "6" & entry, fieldMapInfo) Then ' 6 ist Suchindex_ID
				Dim fd As clRowData.clFieldData = row.FieldData(fieldMapInfo)
				If IsNotEmpty(fd.Text) Then
					Dim rowIDere As New clRowIdentifier(fd.Text, If(DataBlock.FieldMap.ContainsKey(value.TableID & "7" & entry), row.FieldData(DataBlock.FieldMap(value.TableID & "7" & entry)).Text, row.Owner), entry)
					Return rowIDere
				End If
			End If
		Next

		Return Nothing
	End Function


	''' <summary>
	''' Person tables come back unchanged. Table 20 maps to KU through field 20610, and table 80
	''' reuses its own key as a KU key. Table 45 follows 45810 recursively, or falls back to an AD
	''' row from 456B0. Any other table, or a 45 row with both fields empty, yields Nothing.
	''' </summary>
	Private Function FindPerson(value As clRowIdentifier) As clRowIdentifier
		If value.TableID.IsAnyOf(mdGlobals.TableMap.PersonTables) Then
			Return value
		ElseIf value.TableID = "20" Then
			Dim fd = DataBlock.GetRow(value).FieldData(mdGlobals.FieldMap("20610"))
			Return New clRowIdentifier(fd.Text, KU.Table.DefaultOwner, KU.Table)
		ElseIf value.TableID = "80" Then
			'#135641: KundenkontoVertrag unterstützt leider nicht die Suche über einen Index
			Return New clRowIdentifier(value.Key, KU.Table.DefaultOwner, KU.Table)
		ElseIf value.TableID = "45" Then
			Dim row = DataBlock.GetRow(value)
			Dim fd = row.FieldData("45810") 'Einheit Person
			If Not fd.Empty Then
				Return FindPerson(New clRowIdentifier(fd.ValueString, WL.Table))
			Else
				fd = row.FieldData("456B0") 'Arbeitnehmer ID
				If Not fd.Empty Then
					Return New clRowIdentifier(fd.ValueString, AD.Table.DefaultOwner, AD.Table)
				Else
					Return Nothing
				End If
			End If
		End If
		Return Nothing
	End Function


	''' <summary>
	''' Not kept when the job is serialized, so a deserialized copy loses its link to the original
	''' job.
	''' </summary>
	<NonSerialized>
	Private moCCReportOriginalPrintJob As clPrintJob = Nothing
	Public Property CCReportOriginalPrintJob As clPrintJob
		Get
			Return moCCReportOriginalPrintJob
		End Get
		Friend Set(value As clPrintJob)
			moCCReportOriginalPrintJob = value
		End Set
	End Property

	Private ReadOnly moLetterRecipientsList As New List(Of clLetterRecipientInfo)

	Private Property RecipientPerson As clRowIdentifier

	Friend Property RecipientAddress As clAddress

	Private Property mstrDefaultLanguage As String = mgDefaultLanguage
	Public Property DefaultLanguage As String
		Get
			Return mstrDefaultLanguage
		End Get
		Private Set(value As String)
			mstrDefaultLanguage = value
		End Set
	End Property

	Private Property mstrLocale As String
	''' <summary>
	''' Falls back to the session user's locale only while no locale is stored and no recipient is
	''' set; with a recipient but no locale, the empty stored value is returned.
	''' </summary>
	Public Property Locale As String
		Get
			If IsEmpty(mstrLocale) AndAlso Recipient Is Nothing Then
				Return SessionInfo.User.Locale
			Else
				Return mstrLocale
			End If
		End Get
		Set(value As String)
			mstrLocale = value
		End Set
	End Property

	''' <summary>
	''' Takes the first two characters of Locale, so "de-DE" gives "de"; Locale values that are
	''' empty or shorter than two characters give Nothing.
	''' </summary>
	Public ReadOnly Property Language As String
		Get
			If IsNotEmpty(Locale) AndAlso Locale.Length >= 2 Then
				Return Locale.Left(2)
			Else
				Return Nothing
			End If
		End Get
	End Property

	Private mbi18nSetupFinished As Boolean = False
	Private mColi18nArchivSubject As New Dictionary(Of String, String)
	Private mColi18nArchivEmailSubject As New Dictionary(Of String, String)
	Private mColi18nArchivEMailBody As New Dictionary(Of String, String)

	''' <summary>
	''' Gibt die Adresse an, die angeschrieben werden soll
	''' </summary>
	''' <remarks></remarks>
	Friend Property LetterRecipientAddress As clAddress = Nothing

	Private Const cstrNone As String = "None"

	''' <summary>
	''' Returns the address that will be used as source if output is mail.
	''' When writing, sets object in archive.
	''' </summary>
	Public Property RecipientSource() As clRowIdentifier
		Get
			' With no archive, the getter returns Nothing and the setter silently discards the
			' value.
			If Archive Is Nothing Then
				Return Nothing
			Else
				Return Archive.Source
			End If
		End Get
		Set(value As clRowIdentifier)
			If Archive IsNot Nothing Then
				Archive.Source = value
			End If
		End Set
	End Property

	''' <summary>
	''' Gibt den Zweck des Druckauftrages an (muss in Dropdownliste FI190 sein)
	''' </summary>
	Public Property AddressUsage As Integer?

	''' <summary>
	''' Original AddressUsage before assigning RecipientEMailAddress
	''' </summary>
	Friend OriginalRecipientAddressUsage As Integer = -1

	Public ArchiveReport As Boolean = False

	Private mdPublishDate As Date?
	''' <summary>
	''' While unset, every read returns a fresh default from clInboxItem rather than a stored date;
	''' use IsPublishDateSet to tell an explicit value from the default.
	''' </summary>
	Public Property PublishDate As Date?
		Get
			If mdPublishDate.HasValue Then
				Return mdPublishDate
			Else
				Return clInboxItem.GetDefaultPublishDate
			End If
		End Get
		Set(value As Date?)
			mdPublishDate = value
		End Set
	End Property

	''' <summary>
	''' Only true if PublishDate was explicitly set
	''' </summary>
	<System.Xml.Serialization.XmlIgnore>
	Public ReadOnly Property IsPublishDateSet As Boolean
		Get
			Return mdPublishDate.HasValue
		End Get
	End Property


	Public WithBelegNo As Boolean = False
	Public ShowFile As Boolean = True
	Public Documentnumber As String = ""
	Public DocumentDate As Date? = Nothing

	''' <summary>Internal_key für dieses Dokument</summary>
	Public InternalKey As String = Nothing
	Public DocumentType As Integer? = Nothing

	Friend IncrementDocumentNumber As Boolean = True


	''' <summary>
	''' Jeder AVM hat hier eine mögliche ID aus 7D603 stehen
	''' </summary>
	Public DMSBarCodeKey As String = ""

#Region "E-Mail Addresses"
	Public EmailAdditionalAttachments As New Dictionary(Of String, String)

	''' <summary>
	''' Kann bei einer Job nicht als "Druck: EMail" bestimmt werden im xls der Quelle, so muss hier festgehalten werden,
	''' an welche Empfaenger Adresse und was soll alles dann ausgegeben werden
	''' </summary>
	Public EmailRecipientTO As String
	Public EmailRecipientCC As String
	Public EmailRecipientBCC As String
	Public EmailFrom As String

#End Region 'E-Mail Addresses

	''' <summary>
	''' Read from the database setting once, when the job is constructed, so later changes to the
	''' setting do not affect existing jobs.
	''' </summary>
	Public PrintBarcode As Boolean = Settings.DBProps.DMSPrintBarcode.Value

	Public FirstPages As Integer = 0

	Public ReportData As clReportData
	Public Archive As clArchiveManager
	Public Receipt As clReceipt
	Friend mstrArchiveSubjectPrefix As String = ""

	''' <summary>
	''' changing this fires StatusChangedEvent
	''' </summary>
	Private mnStatus As enPrintJobStatus

	Public Event StatusChanged As StatusChangedEventHandler

	''' <summary>
	''' StatusChanged is raised only when the value actually differs, so assigning the current
	''' status again raises no event.
	''' </summary>
	Public Property Status As enPrintJobStatus
		Get
			Return mnStatus
		End Get
		Set(value As enPrintJobStatus)
			If mnStatus <> value Then
				mnStatus = value
				RaiseEvent StatusChanged(Me, EventArgs.Empty)
			End If
		End Set
	End Property

	Public ArchiveFileName As String
	Public ArchiveFileDesignation As String

	Public ExportFileName As String
	Public DesiredShippingExportDirectory As String

	''' <summary>
	''' Binary deserialization runs no field initializers, so after deserialization this dictionary,
	''' like the other NonSerialized fields, is Nothing.
	''' </summary>
	<NonSerialized>
	Public AdditionalData As New Dictionary(Of String, Object)

	''' <summary>
	''' Available to assign values to edit controls - currently used for output masks
	''' </summary>
	<NonSerialized>
	Public AdditionalFillValues As New Dictionary(Of String, Object)


	<NonSerialized>
	Public ExternalDataSource As Object

	Public Report As mdReport.IReport

	''' <summary>
	''' Der Kombi-Bericht, in dessen Lauf dieser Druckauftrag entsteht
	''' </summary>
	<NonSerialized>
	Public ParentMetafileReport As mdReport.IReport

	Public ReportStationaryID As String

#End Region 'Member

End Class
