' Represents a stored campaign row and runs its action over a set of recipients.
' GetRecipientDataTable loads recipient data from one of three sources: a SQL query, the stored
' SQL of a saved report, or CSV text kept in the row itself. GetRecipients turns that data into
' row identifiers of the recipient table. Run stamps the run time and passes every setting to
' DoAction, which either hands printing to the mass print or runs a per-recipient delegate through
' ForEachRecipient. Additional settings for each action are kept as XML in two fields and read by
' reflection through the clSettingsXml subclasses. ParameterCache is shared between loading
' recipients and running scripts, so query parameters are asked for only once.
Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Eine Kampagne (Tabelle 9E, Config_KP_KP): Empfängerquelle (Abfrage, gespeicherter Bericht oder
''' statische Liste), Empfängertabelle und die Aktion, die für jeden Empfänger ausgeführt wird.
''' </summary>
Public Class clCampaign
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Stored as integers in field 9E807 through ActionValue, so the numbers must stay as they are;
    ''' the descriptions fill the selection list.
    ''' </summary>
    Public Enum enCampaignAction
        <Description("Drucken")> enPrint = 0
        <Description("SMS versenden")> enSendSMS = 1
        <Description("Teilnehmer zu Veranstaltung hinzufügen")> enAddPeopleToEvent = 2
        <Description("Datei-Upload")> enFileUpload = 3
        <Description("Prozess starten")> enStartProcess = 4
        <Description("Script ausführen")> enExecuteScript = 5
        <Description("Verträge zur KiStAM-Anfrage hinzufügen")> enAddContractsToKiStAMQuery = 6
        <Description("Gesammelte Dokumente drucken")> enPrintEventDocuments = 7
        <Description("Berechnungsschreiben drucken")> enPrintTransaction = 8
        <Description("Geldwäscheprüfung")> enCheckML = 9
        <Description("Tag zuordnen")> enCreateTag = 10
        <Description("Eigenschaft anlegen")> enCreateProperty = 11
        <Description("Fall-Startdokument drucken")> enPrintCaseStartDocument = 12
        <Description("Bericht drucken")> enPrintReport = 13
    End Enum

    ''' <summary>
    ''' Stored in field 9E803; AddItemToStaticCampaign filters on the number of List, so the numbers
    ''' must stay as they are.
    ''' </summary>
    Public Enum enRecipientSource
        SQL = 0
        Report = 1
        List = 2
    End Enum

    ''' <summary>Zustand der Zeile der Kampagne: gespeichert (aktiv) oder neu.</summary>
    Public Enum enObjectStatus
        ''' <summary>
        ''' Mapped onto row statuses so that Run can compare Row.Status with enActive directly.
        ''' </summary>
        enActive = clRowData.enRowStatus.enReady
        enNew = clRowData.enRowStatus.enPreparedForAdding
    End Enum

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "9E"
        End Get
    End Property

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oIdentifier As clRowIdentifier)
        MyBase.New(oDataBlock, oIdentifier)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strCampaignID As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strCampaignID, xtbl.KP.Table))
    End Sub

    <FieldID("9E800")> Public Property Name As String
    <FieldID("9E801")> Public Property Description As String
    <FieldID("9E802")> Public Property LastRun As Date?
    ''' <summary>
    ''' Raw stored number behind RecipientSource; ActionValue plays the same part for Action.
    ''' </summary>
    <FieldID("9E803")> Public Property RecipientSourceValue As Integer
    <FieldID("9E804")> Public Property RecipientReport As String
    <FieldID("9E805")> Public Property RecipientQuery As String
    <FieldID("9E806")> Public Property RecipientTable As String
    <FieldID("9E807")> Public Property ActionValue As Integer
    <FieldID("9E808")> Public Property Report1 As String
    <FieldID("9E809")> Public Property Report2 As String
    <FieldID("9E810")> Public Property Report3 As String
    <FieldID("9E811")> Public Property Report4 As String
    <FieldID("9E812")> Public Property Report5 As String
    <FieldID("9E813")> Public Property Printer As String
    <FieldID("9E814")> Public Property Archive As Boolean
    <FieldID("9E815")> Public Property OpenFiles As Boolean
    <FieldID("9E816")> Public Property ExportDir As String
    <FieldID("9E817")> Public Property SMSText As String
    <FieldID("9E818")> Public Property EventData As String
    <FieldID("9E819")> Public Property OpenMasterFile As Boolean
    <FieldID("9E821")> Public Property IdenticalForAllRecipient As Boolean
    <FieldID("9E822")> Public Property DateiUploadSettings As String
    <FieldID("9E823")> Public Property MiscSettings As String
    <FieldID("9E824")> Public Property PrePostScript As String
    ''' <summary>
    ''' CSV text of a static recipient list, written by SetRecipientDataTable and read when the
    ''' source is List.
    ''' </summary>
    <FieldID("9E825")> Public Property RecipientData As String

    ''' <summary>Parameterantworten der Empfängerabfrage, damit sie nicht erneut erfragt werden.</summary>
    Public Property ParameterCache As New mdReport.ReportParameterCache

    Public Property Action As enCampaignAction
        Get
            ' Cast without a range check: an unknown stored number gives an enum value without a
            ' name, which DoAction rejects in its Case Else.
            Return CType(ActionValue, enCampaignAction)
        End Get
        Set(value As enCampaignAction)
            ActionValue = value
        End Set
    End Property

    Public Property RecipientSource As enRecipientSource
        Get
            Return CType(RecipientSourceValue, enRecipientSource)
        End Get
        Set(value As enRecipientSource)
            RecipientSourceValue = value
        End Set
    End Property

    ''' <summary>Alle Kampagnenarten für Auswahllisten, in der Reihenfolge der Enum-Werte.</summary>
    Public Shared ReadOnly Property AvailableCampaignTypes As List(Of clListboxEntry(Of enCampaignAction))
        Get
            ' Pairs each enum value with its translated description.
            Return [Enum].GetValues(GetType(enCampaignAction)).Cast(Of enCampaignAction)().Select(Function(n) New clListboxEntry(Of enCampaignAction)(n, _T(GetDescription(n)))).ToList()
        End Get
    End Property

    ''' <summary>Ein identisches Ergebnis für alle Empfänger ist bei jeder Ausgabe möglich, sobald eine gewählt ist.</summary>
    Public Shared Function CanUseIdenticalResult(ByVal strPrinter As String) As Boolean
        ' Only the printer string is checked; the action type plays no part.
        Return IsNotEmpty(strPrinter)
    End Function

    ''' <summary>Speichert die Tabelle als statische Empfängerliste (CSV mit ";" und ",").</summary>
    Public Sub SetRecipientDataTable(ByVal oTable As DataTable)
        RecipientData = GetRecipientDataFromDataTable(oTable)
    End Sub

    ''' <summary>Die Tabelle als Text einer statischen Empfängerliste (Feld 9E825).</summary>
    Public Shared Function GetRecipientDataFromDataTable(ByVal oTable As DataTable) As String
        Return RecipientCsv().GetCsvFromRecordset(oTable)
    End Function

    Private Shared Function RecipientCsv() As clCSVImport
        ' The same settings serve for writing and parsing, so the stored text reads back as
        ' written: semicolon separators, comma decimals and double-quote quoting.
        Return New clCSVImport With {.Delimiter = ";", .DecimalPoint = ",", .Quote = """"}
    End Function

    ''' <summary>Lädt die Empfängerdaten aus der gespeicherten Quelle.</summary>
    Public Function GetRecipientDataTable() As DataTable
        Select Case RecipientSource
            Case enRecipientSource.List
                ' An empty list gives Nothing, which GetRecipients turns into an empty recipient
                ' list.
                If IsEmpty(RecipientData) Then Return Nothing
                Dim oCsv = RecipientCsv()
                oCsv.Data = RecipientData
                ' Parsed with a header row, so the first CSV line supplies the column names.
                oCsv.HasHeader = True
                oCsv.Parse(DataBlock)
                Return oCsv.Recordset
            Case enRecipientSource.Report
                ' Fetches the stored report text through field 90003, filtered by RecipientReport,
                ' and decodes it into SQL; missing text returns Nothing below.
                Dim strSQL = Decode(MakeText(DataBlock.GetDomFirst("90003", {New String() {"90000", RecipientReport}})))
                If IsEmpty(strSQL) Then Return Nothing
                ' The report SQL is expanded by BuildReportQuery using the shared parameter cache,
                ' with the query timeout from the DB properties.
                Return DataBlock.GetDataEngine.GetDataTableFromQuery(BuildReportQuery(DataBlock, strSQL, Nothing, ParameterCache, "", 0, True), True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
            ' Covers SQL and any unknown stored source number.
            Case Else
                If IsEmpty(RecipientQuery) Then Return Nothing
                ' User parameters in the query are resolved through ParameterCache, so a second
                ' call does not ask again.
                Return DataBlock.GetDataEngine.GetDataTableFromQuery(ParseUserParameters(DataBlock, Nothing, RecipientQuery, True, ParameterCache), True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
        End Select
    End Function

    ''' <summary>Die Empfänger der Empfängertabelle aus den Empfängerdaten.</summary>
    Public Function GetRecipients() As List(Of clRowIdentifier)
        Dim oData = GetRecipientDataTable()
        ' With no data or no recipient table, the result is an empty list rather than Nothing.
        If oData Is Nothing OrElse IsEmpty(RecipientTable) Then Return New List(Of clRowIdentifier)
        ' Maps the data rows to identifiers of RecipientTable; only the values of the returned
        ' collection are kept.
        Return New clPossibleObjectsList(DataBlock, oData).GetObjects(RecipientTable).Values.ToList()
    End Function

    ''' <summary>Führt die Kampagne ohne Oberfläche für alle Empfänger aus (Batchjob, Script).</summary>
    Public Sub Run(ByVal oProgress As clProgressCallback)
        Dim listItems = GetRecipients()
        ' An empty recipient list still gets a progress of size 1.
        If oProgress Is Nothing Then oProgress = New clProgressCallback(Math.Max(1, listItems.Count))
        ' Only a saved campaign gets LastRun stamped and saved, and this happens before the
        ' action, so it is set even if the action later fails; a new campaign runs without being
        ' stored.
        If Row.Status = enObjectStatus.enActive Then
            LastRun = Now
            Save()
        End If
        ' Runs non-interactively; the query text is passed only when the recipients come from SQL.
        DoAction(DataBlock, oProgress, Identifier, listItems, Action, True, RecipientTable, Archive, SMSText, Report1, Report2, Report3, Report4, Report5,
                 Printer, ExportDir, OpenFiles, OpenMasterFile, EventData, IdenticalForAllRecipient, DateiUploadSettings, MiscSettings,
                 If(RecipientSource = enRecipientSource.SQL, RecipientQuery, Nothing), PrePostScript, ParameterCache, RecipientSource)
    End Sub

    ''' <summary>
    ''' Führt die Aktion der Kampagne für die Empfänger aus. Drucke laufen als Massenaktion,
    ''' Prozesse und Scripte je Empfänger mit Meldung an den Fortschritt.
    ''' </summary>
    Public Shared Sub DoAction(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal oCampaignID As clRowIdentifier,
                               ByVal listItems As List(Of clRowIdentifier), ByVal nAction As enCampaignAction, ByVal bNonInteractive As Boolean,
                               ByVal strRecipientTable As String, ByVal bArchive As Boolean, ByVal strSMSText As String,
                               ByVal strReport1 As String, ByVal strReport2 As String, ByVal strReport3 As String, ByVal strReport4 As String, ByVal strReport5 As String,
                               ByVal strPrinter As String, ByVal strExportDir As String, ByVal bOpenFiles As Boolean, ByVal bOpenMasterFile As Boolean,
                               ByVal strEventData As String, ByVal bIdenticalForAllRecipient As Boolean, ByVal strUploadSettings As String,
                               ByVal strMiscSettings As String, ByVal strSQL As String, ByVal strPrePostScript As String,
                               ByVal oParameterCache As mdReport.ReportParameterCache, ByVal nSource As enRecipientSource)
        ' The additional settings are parsed once per call; empty XML leaves all of them at their
        ' defaults.
        Dim oMisc As New clMiscSettings(strMiscSettings)
        Dim oReportTable = mdGlobals.TableMap("90")
        Select Case nAction
            Case enCampaignAction.enPrint, enCampaignAction.enPrintReport, enCampaignAction.enPrintCaseStartDocument, enCampaignAction.enPrintTransaction
                ' Transaction printing uses only the charge report from the additional settings;
                ' the other print actions use the five report slots.
                Dim arrReports = If(nAction = enCampaignAction.enPrintTransaction, {oMisc.ChargeReport}, {strReport1, strReport2, strReport3, strReport4, strReport5})
                ' Empty slots are dropped, so with Report1 and Report3 set two reports are
                ' printed; each ID is built in table 90 with its default owner.
                Dim oReportIDs = arrReports.Where(Function(s) IsNotEmpty(s)).Select(Function(s) New clRowIdentifier(s, oReportTable.DefaultOwner, oReportTable)).ToList()
                clPrintReportMassAction.PrintReport(oDataBlock, oProgress, listItems, oReportIDs, strPrinter, bArchive, "", strExportDir, bOpenFiles, bOpenMasterFile,
                                                    oMisc.SplitMasterFile, oCampaignID, bIdenticalForAllRecipient, Nothing, Nothing, oParameterCache, oMisc.OnlinePublishDate, oMisc.LetterReason)
            Case enCampaignAction.enStartProcess
                ' A failing process start is reported for that recipient, and the loop goes on
                ' with the next one.
                ForEachRecipient(oProgress, listItems, Sub(oID) clProcess.StartProcess(oDataBlock, oMisc.ProcessID, oID, oMisc.ProcessAttributes))
            Case enCampaignAction.enExecuteScript
                ' One script host serves all recipients and shares the campaign's parameter cache.
                Dim oVBA As New clVBA(oDataBlock, "clCampaign.DoAction", oParameterCache)
                ForEachRecipient(oProgress, listItems, Sub(oID) oVBA.ExecuteScript(oMisc.ScriptModuleName, oMisc.ScriptMethod, oID))
            Case enCampaignAction.enAddContractsToKiStAMQuery
                ' Each contract's persons are queued for the BZSt account of the access data; Commit builds and checks the request.
                Dim oManager As New clKiStAMManager(oDataBlock, clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing).KiStAvDL_AccountID)
                ' Begin comes before queuing and Commit after the loop; errors for single
                ' recipients are caught in ForEachRecipient, so Commit is still reached, even
                ' after the user stops part way.
                oManager.Begin()
                ForEachRecipient(oProgress, listItems, Sub(oID) oManager.AddSingleRequestToQueue(oDataBlock, clElmaKiStAM.enAbfrageart.KiStAm, oMisc.Anlassanfrage, oID))
                oManager.Commit()
            Case enCampaignAction.enCreateTag
                ForEachRecipient(oProgress, listItems, Sub(oID)
                                                           ' A new tag is saved for each recipient, so running
                                                           ' the campaign again adds further tags.
                                                           Dim oTag As New clTag(oDataBlock) With {.Type = oMisc.TagType, .Comment = oMisc.TagComment, .Target = oID}
                                                           oTag.Save()
                                                       End Sub)
            Case enCampaignAction.enCreateProperty
                ForEachRecipient(oProgress, listItems, Sub(oID)
                                                           ' Missing valid-from or valid-to dates are passed as
                                                           ' the Date default, and an empty value as Nothing.
                                                           Dim oProperty = clProperty.SetPropertyByPropertyID(oDataBlock, oID, oMisc.PropertyType, oMisc.PropertyValidFrom.GetValueOrDefault(), oMisc.PropertyValidTo.GetValueOrDefault(),
                                                                                                              oCampaignID, If(IsEmpty(oMisc.PropertyValue), Nothing, oMisc.PropertyValue))
                                                           ' Setting the description needs a second save of the
                                                           ' property that was already set.
                                                           If IsNotEmpty(oMisc.PropertyDescription) Then
                                                               oProperty.Description = oMisc.PropertyDescription
                                                               oProperty.Save()
                                                           End If
                                                       End Sub)
            ' enSendSMS, enAddPeopleToEvent, enFileUpload, enPrintEventDocuments and enCheckML
            ' have no case here and end up in this exception.
            Case Else
                Throw New mimevel.common.Exceptions.MimevelException(_TF("Die Kampagnenart {0} kann hier nicht ausgeführt werden.", GetDescription(nAction)))
        End Select
    End Sub

    ''' <summary>
    ''' oProgress must not be Nothing. Start and Done bracket the loop; a stop request ends it
    ''' before the next recipient. Each exception is reported for its recipient together with the
    ''' exception and does not end the run, and the counter advances once per handled recipient.
    ''' </summary>
    Private Shared Sub ForEachRecipient(ByVal oProgress As clProgressCallback, ByVal listItems As List(Of clRowIdentifier), ByVal oAction As Action(Of clRowIdentifier))
        oProgress.Start()
        For Each oID In listItems
            If oProgress.UserTerminated Then Exit For
            oProgress.FireItemStarted(oID, "")
            Try
                oAction(oID)
                oProgress.FireItemFinished(oID, _T("erledigt"), Nothing, Nothing)
            Catch ex As Exception
                oProgress.FireItemFinished(oID, ex.Message, ex, Nothing)
            End Try
            oProgress.Increment()
        Next
        oProgress.Done()
    End Sub

    ''' <summary>
    ''' Fügt Datensätze einer statischen Kampagne (Empfängerliste) hinzu; der Benutzer wählt die
    ''' Kampagne oder legt eine neue an.
    ''' </summary>
    Public Shared Sub AddItemToStaticCampaign(ByVal oParent As IWin32Window, ByVal oDataBlock As clDataBlock, ByVal oItems As IEnumerable(Of clRowIdentifier))
        Dim oSql As New clSQLQueryNew(xtbl.KP.Table, enSqlFlags.None)
        oSql.Fields.AddRange("9E000", "9E800")
        ' Only campaigns whose source is a static list are offered.
        oSql.Where.AddSimplePart("9E803", CInt(enRecipientSource.List))
        Dim arrOptions As New List(Of String)
        Dim oCampaigns = oSql.GetRowDataList(oDataBlock)
        For i = 0 To oCampaigns.Count - 1
            ' Each option carries a number after "|": the index of an existing campaign, Count for
            ' a new one, or -1 for cancel; the returned value is compared with these numbers
            ' below.
            arrOptions.Add(oCampaigns(i).FieldData("9E800", Nothing).ValueString & "|" & i)
        Next
        arrOptions.Add(_T("Neue Kampagne") & "|" & oCampaigns.Count)
        arrOptions.Add(_T("Abbrechen") & "|-1")
        Dim nSelected = ShowInfo(oParent, _T("Zu Kampagne hinzufügen"), _T("Kampagne auswählen"), Nothing, Nothing, arrOptions.ToArray())
        If nSelected < 0 Then Return

        Dim oCampaign As clCampaign
        If nSelected < oCampaigns.Count Then
            oCampaign = New clCampaign(oDataBlock, oCampaigns(nSelected).Identifier)
        Else
            ' A new campaign gets the next counter key, a name built from the time and user, a
            ' list source, and report printing as its action.
            oCampaign = New clCampaign(oDataBlock) With {.Key = xtbl.KP.Table.GetCounterValue(oDataBlock),
                .Name = "Kampagne " & Now.ToString("G") & " " & User.UserID, .RecipientSource = enRecipientSource.List, .Action = enCampaignAction.enPrintReport}
        End If

        ' An existing list is extended; a new campaign, or one with no list yet, starts from an
        ' empty table.
        Dim oData = If(oCampaign.GetRecipientDataTable(), New DataTable)
        For Each oID In oItems
            ' Columns are the key field and, where present, the owner field of each item's table;
            ' items from different tables add their own columns to the same data.
            Dim strKeyCol = oID.Table.KeyField.RealFieldName, strOwnerCol = oID.Table.OwnerField?.RealFieldName
            If Not oData.Columns.Contains(strKeyCol) Then oData.Columns.Add(strKeyCol)
            If strOwnerCol IsNot Nothing AndAlso Not oData.Columns.Contains(strOwnerCol) Then oData.Columns.Add(strOwnerCol)
            Dim oNew = oData.NewRow()
            oNew(strKeyCol) = oID.Key
            If strOwnerCol IsNot Nothing Then oNew(strOwnerCol) = oID.Owner
            oData.Rows.Add(oNew)
            ' The first item's table becomes the recipient table when none is set; later items do
            ' not change it.
            If IsEmpty(oCampaign.RecipientTable) Then oCampaign.RecipientTable = oID.TableID
        Next
        ' The whole CSV text is rewritten from the extended table before saving.
        oCampaign.SetRecipientDataTable(oData)
        oCampaign.Save()
    End Sub

    ''' <summary>Legt eine Kampagne aus einer exportierten Konfiguration (ToConfigXML) unter neuer ID an.</summary>
    Public Shared Function ImportCampaign(ByVal oDataBlock As clDataBlock, ByVal strXml As String) As clRowData
        Dim oImported As New clRowData(xtbl.KP.Table)
        oImported.FromValidXML(strXml)
        ' Cloned under a fresh counter key and marked for adding, so the import is added as a new
        ' row next to any existing campaign.
        Dim oRow = oImported.CloneForAddNew(xtbl.KP.Table.GetCounterValue(oDataBlock))
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        oRow.Save(oDataBlock, Nothing, Nothing)
        ' Returns the row as read back after saving.
        Return oDataBlock.GetRow(oRow.Identifier, True, False)
    End Function

    ''' <summary>Einstellungen als XML: ein Element je öffentlicher Eigenschaft.</summary>
    Public MustInherit Class clSettingsXml
        Protected Sub New(ByVal strXml As String)
            ' Empty XML leaves every property at its default.
            If IsEmpty(strXml) Then Return
            For Each xe In XElement.Parse(strXml).Elements()
                ' Child elements are matched to properties by their local name; unknown names and
                ' empty values are skipped.
                Dim oProp = Me.GetType().GetProperty(xe.Name.LocalName)
                If oProp Is Nothing OrElse IsEmpty(xe.Value) Then Continue For
                ' A Nullable property is converted to its underlying type, so Date? is handled
                ' like Date.
                Dim t = If(Nullable.GetUnderlyingType(oProp.PropertyType), oProp.PropertyType)
                ' Enums are parsed by name, dates and all other types with the invariant culture;
                ' for example "<Anlassanfrage>True</Anlassanfrage>" sets the Boolean through
                ' Convert.ChangeType.
                oProp.SetValue(Me, If(t.IsEnum, [Enum].Parse(t, xe.Value), If(t Is GetType(Date), Date.Parse(xe.Value, Globalization.CultureInfo.InvariantCulture), Convert.ChangeType(xe.Value, t, Globalization.CultureInfo.InvariantCulture))))
            Next
        End Sub

        Public Function GetXml() As String
            ' The root element is the type name without its first two characters, so
            ' clMiscSettings gives "MiscSettings"; the constructor never checks the root name.
            Dim xRoot As New XElement(Me.GetType().Name.Substring(2))
            For Each oProp In Me.GetType().GetProperties()
                Dim oValue = oProp.GetValue(Me)
                ' Dates are written in the round-trip "o" format, which Date.Parse reads back.
                If TypeOf oValue Is Date Then oValue = CDate(oValue).ToString("o")
                ' Nothing becomes an empty element, which the constructor skips, so that property
                ' keeps its default.
                xRoot.Add(New XElement(oProp.Name, If(oValue Is Nothing, "", Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture))))
            Next
            Return xRoot.ToString()
        End Function
    End Class

    ''' <summary>Weitere Einstellungen der Kampagne (Feld 9E823).</summary>
    Public Class clMiscSettings
        Inherits clSettingsXml
        ''' <summary>
        ''' Reads the XML of field 9E823; each property matches one element name.
        ''' </summary>
        Public Sub New(ByVal strXml As String)
            MyBase.New(strXml)
        End Sub
        Public Property ScriptModuleName As String
        Public Property ScriptMethod As String
        Public Property ProcessID As String
        Public Property ProcessAssignedUser As String
        Public Property ProcessAttributes As String
        Public Property Anlassanfrage As Boolean
        Public Property Berechnung As String
        Public Property BerechnungsProfil As String
        Public Property Transaction As String
        Public Property ChargeReport As String
        Public Property SplitMasterFile As clPrintReportMassActionRunner.enSplitMasterfile
        Public Property TestAllPePs As Boolean
        Public Property SkipFalseNegatives As Boolean
        Public Property TestNoPePPersonallyNoticed As Boolean
        Public Property StartProcessForMatches As Boolean
        Public Property PePProoveProcessID As String
        Public Property PepRestrictionLists As String
        Public Property PepExcludeLists As String
        Public Property CaseTypeID As String
        Public Property OnlinePublishDate As Date?
        Public Property LetterReason As String
        Public Property PrintSpoolerDocumentsCombineDocsByRecipient As Boolean
        Public Property PrintSpoolerDocumentsOutput As String
        Public Property PrintSpoolerDocumentsPreletterReport As String
        Public Property PrintSpoolerDocumentsLetterReason As String
        Public Property TagType As String
        Public Property TagComment As String
        Public Property PropertyGroup As String
        Public Property PropertyType As String
        Public Property PropertyValue As String
        Public Property PropertyValidFrom As Date?
        Public Property PropertyValidTo As Date?
        Public Property PropertyDescription As String
    End Class

    ''' <summary>Einstellungen des Datei-Uploads (Feld 9E822).</summary>
    Public Class clDateiuploadSettings
        Inherits clSettingsXml
        ''' <summary>
        ''' Reads the XML of field 9E822, one element per property.
        ''' </summary>
        Public Sub New(ByVal strXml As String)
            MyBase.New(strXml)
        End Sub
        Public Property Dateiname As String
        Public Property Betreff As String
        Public Property CreateDmsEvent As Boolean
        Public Property DMSType As String
        Public Property DMSSubject As String
    End Class

End Class
