' Integration tests run against the database opened by TestDatabase.Open, calling the same classes
' the program's pages, menus and console start use. Each test builds its rows with Exec, deleting
' any left from earlier runs before inserting. It then runs a campaign, mail, archive, import,
' script or batch job and checks rows, returned text or captured output. The module KuLesen, saved
' from ReadCustomerScript, serves the campaign, script and batch-job tests through Mark, Name and
' Count. LocalSmtpServer receives one mail on a loopback port.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Npgsql

''' <summary>
''' Campaigns, e-mail, archive, import, scripts and batch jobs (areas A20 to A25), each through the
''' classes that the program's pages, menus and command line call.
''' </summary>
Public Class CampaignMailArchiveScriptTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test opens the test database afresh
    ''' through this field.
    ''' </summary>
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>
    ''' Fails the test when the statement does not report IsOk, with the SQL as the failure message.
    ''' </summary>
    Private Sub Exec(strSQL As String, ParamArray arrParams As NpgsqlParameter())
        Assert.True(moDataBlock.GetDataEngine().ExecLayer.ExecuteWithParameters(strSQL, arrParams).IsOk, strSQL)
    End Sub

    ''' <summary>
    ''' Returns the raw value; PostgreSQL returns COUNT(*) as bigint, which is why the tests compare
    ''' with 2L and CLng.
    ''' </summary>
    Private Function Scalar(strSQL As String, ParamArray arrParams As NpgsqlParameter()) As Object
        Return moDataBlock.GetDataEngine().ExecLayer.ExecuteScalar(strSQL, arrParams)
    End Function

    Private Sub AddCustomer(strKey As String, strName As String)
        ' Deleting first lets the insert run again when the row remains from an earlier run; a
        ' recreated customer also starts without a remark.
        Exec("DELETE FROM Agentur_KU_Kunden WHERE KU_MgNr = @id", New NpgsqlParameter("id", strKey))
        Exec("INSERT INTO Agentur_KU_Kunden (KU_MgNr, KU_Name, KU_Owner) VALUES (@id, @name, @owner)",
             New NpgsqlParameter("id", strKey), New NpgsqlParameter("name", strName), New NpgsqlParameter("owner", xtbl.KU.Table.DefaultOwner))
    End Sub

    ''' <summary>A script module of the code table (33), as the code centre saves it.</summary>
    Private Sub SaveScriptModule(strName As String, strCode As String)
        ' Same delete-then-insert. The module is stored under its bare name and referenced
        ' elsewhere as "33/KuLesen".
        Exec("DELETE FROM Agentur_PT_PT WHERE PT_Typname = @id", New NpgsqlParameter("id", strName))
        Exec("INSERT INTO Agentur_PT_PT (PT_Typname, PT_Prozedur, PT_Owner) VALUES (@id, @code, @owner)",
             New NpgsqlParameter("id", strName), New NpgsqlParameter("code", strCode), New NpgsqlParameter("owner", xtbl.PT.Table.DefaultOwner))
    End Sub

    ''' <summary>
    ''' Its first line marks it as VB.NET, and the class takes a clVBA in its constructor. Name
    ''' reads field 10800 of a customer. Mark writes "erreicht" into field 10015, which the campaign
    ''' test reads back as KU_Bemerkung. Count returns "Kunden: " followed by the row count.
    ''' </summary>
    Private Const ReadCustomerScript As String =
        "'VB.NET" & vbLf &
        "Imports eAgentur" & vbLf &
        "Public Class KuLesen" & vbLf &
        "    Private vb As clVBA" & vbLf &
        "    Public Sub New(oVB As clVBA)" & vbLf &
        "        vb = oVB" & vbLf &
        "    End Sub" & vbLf &
        "    Public Function Name(strKey As String) As String" & vbLf &
        "        Return vb.GetDataBlock().QueryRow(New clRowIdentifier(strKey, mdGlobals.TableMap(""10""))).FieldData(""10800"").ValueString" & vbLf &
        "    End Function" & vbLf &
        "    Public Function Mark(oID As clRowIdentifier) As Object" & vbLf &
        "        Dim oRow = vb.GetDataBlock().QueryRow(oID)" & vbLf &
        "        oRow.SetFieldData(""10015"", ""erreicht"")" & vbLf &
        "        oRow.Save(vb.GetDataBlock())" & vbLf &
        "        Return Nothing" & vbLf &
        "    End Function" & vbLf &
        "    Public Function Count() As String" & vbLf &
        "        Return ""Kunden: "" & vb.GetValueFromQuery(""SELECT COUNT(*) FROM Agentur_KU_Kunden"", False).ToString()" & vbLf &
        "    End Function" & vbLf &
        "End Class" & vbLf

    ' --- the jobs -------------------------------------------------------------------------------

    <Fact>
    Public Sub CampaignRunsItsScriptForTheTwoRecipientsItSelects()
        AddCustomer("KP1", "Kampagne")
        AddCustomer("KP2", "Kampagne")
        ' Only the first two carry the name the recipient query selects, so KP3 checks that the
        ' query decides who is processed.
        AddCustomer("KP3", "Andere")
        SaveScriptModule("KuLesen", ReadCustomerScript)
        ' The campaign runs Mark of module 33/KuLesen for each recipient, identified by the key
        ' and owner columns the query returns.
        Dim oCampaign As New clCampaign(moDataBlock) With {
            .Key = xtbl.KP.Table.GetCounterValue(moDataBlock), .Name = "Test", .RecipientTable = "10",
            .RecipientSource = clCampaign.enRecipientSource.SQL,
            .RecipientQuery = "SELECT KU_MgNr, KU_Owner FROM Agentur_KU_Kunden WHERE KU_Name = 'Kampagne'",
            .Action = clCampaign.enCampaignAction.enExecuteScript,
            .MiscSettings = New clCampaign.clMiscSettings(Nothing) With {.ScriptModuleName = "33/KuLesen", .ScriptMethod = "Mark"}.GetXml()}

        Dim oProgress As New clProgressCallback(1)
        Dim listDone As New List(Of String)
        ' Records each finished recipient by key, appending the error message when it failed, so a
        ' script error shows in the assertion as, for example, "KP1: message".
        AddHandler oProgress.ItemFinished, Sub(oID, strMessage, oError, oData) listDone.Add(CType(oID, clRowIdentifier).Key & If(oError Is Nothing, "", ": " & oError.Message))
        oCampaign.Run(oProgress)

        ' Sorted, since the order of completion is not part of the rule.
        Assert.Equal({"KP1", "KP2"}, listDone.OrderBy(Function(s) s).ToArray())
        ' Both rows were recreated without a remark, so two marked rows show that Mark ran and
        ' saved once per recipient.
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM Agentur_KU_Kunden WHERE KU_Bemerkung = 'erreicht'")))
    End Sub

    <Fact>
    Public Sub MailIsSentToTheSmtpServerOfTheSetting()
        Using oServer As New LocalSmtpServer()
            ' The loopback address, the port the listener got and the notls flag, in the
            ' host:port;flags form of the setting.
            UseSmtpServer("127.0.0.1:" & oServer.Port & ";notls")
            Using oMail = mdEMail.CreateMail("kunde@example.org", "", "Ihre Unterlagen", "Guten Tag")
                mdEMail.SendMail(oMail, Nothing, Nothing, Nothing)
            End Using
            ' Blocks until the server has read the dialogue, so the RCPT TO line, headers and body
            ' can be checked in one string.
            Dim strReceived = oServer.WaitForMail()
            Assert.Contains("RCPT TO:<kunde@example.org>", strReceived)
            Assert.Contains("Subject: Ihre Unterlagen", strReceived)
            Assert.Contains("Guten Tag", strReceived)
        End Using
    End Sub

    <Fact>
    Public Sub FileIsArchivedAndReadBack()
        AddCustomer("AR1", "Archiv")
        ' The path is per test database and ends with a separator, so the StartsWith check below
        ' cannot match a sibling folder with a longer name.
        Settings.DBProps.ArchivePath.Value = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_archive") & Path.DirectorySeparatorChar
        Dim strFile = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_brief.txt")
        File.WriteAllText(strFile, "Inhalt des Briefes")

        ' Returns the identifier of the archive event created for customer AR1; the archive
        ' manager then opens that event's primary file.
        Dim ridEvent = New clVBA(moDataBlock, "Test").ArchiveFile(strFile, New clRowIdentifier("AR1", xtbl.KU.Table), "Brief", "Betreff")

        Dim oFile = New clArchiveManager(moDataBlock, ridEvent).PrimaryFile
        ' The stored file lies under the archive path, not at the temp file, and its bytes read
        ' back as the written text.
        Assert.StartsWith(Settings.DBProps.ArchivePath.Value, oFile.File)
        Assert.Equal("Inhalt des Briefes", Text.Encoding.UTF8.GetString(oFile.GetBytes()))
    End Sub

    <Fact>
    Public Sub CsvOfTwoPersonsIsImported()
        Exec("DELETE FROM Agentur_KU_Kunden WHERE KU_MgNr IN ('IM1', 'IM2')")
        Dim strFile = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_import.csv")
        ' The header uses real column names, so AutoAssignColumns can map each column to its
        ' field.
        File.WriteAllText(strFile, "KU_MgNr;KU_Name;KU_Vorname" & vbCrLf & "IM1;Muster;Anna" & vbCrLf & "IM2;Beispiel;Bert" & vbCrLf)

        Dim oRights = ImportCsv(strFile, True)

        ' CountAdd is summed over all tables the columns belong to; both rows are new, since they
        ' were deleted above.
        Assert.Equal(2, oRights.Values.Sum(Function(r) r.CountAdd))
        Assert.Equal("Anna", Scalar("SELECT KU_Vorname FROM Agentur_KU_Kunden WHERE KU_MgNr = 'IM1'"))
        Assert.Equal("Beispiel", Scalar("SELECT KU_Name FROM Agentur_KU_Kunden WHERE KU_MgNr = 'IM2'"))
    End Sub

    <Fact>
    Public Sub ScriptReadsARecordThroughClVBA()
        AddCustomer("SC1", "Skriptleser")
        SaveScriptModule("KuLesen", ReadCustomerScript)
        ' ExecuteScript passes "SC1" to the module's Name method and returns its text.
        Assert.Equal("Skriptleser", New clVBA(moDataBlock, "Test").ExecuteScript("33/KuLesen", "Name", "SC1"))
    End Sub

    <Fact>
    Public Sub BatchJobRunsFromTheCommandLine()
        SaveScriptModule("KuLesen", ReadCustomerScript)
        Exec("DELETE FROM Config_BJ_BatchJobs WHERE BJ_ID = 'TESTJOB'")
        Exec("INSERT INTO Config_BJ_BatchJobs (BJ_ID, BJ_ScriptModule, BJ_Script, BJ_Owner) VALUES ('TESTJOB', @module, @script, @owner)",
             New NpgsqlParameter("module", "33/KuLesen"), New NpgsqlParameter("script", "Count"), New NpgsqlParameter("owner", xtbl.BJ.Table.DefaultOwner))
        ' Computed before the run with the query the script uses, so it matches as long as the
        ' table does not change in between.
        Dim strExpected = "Kunden: " & Scalar("SELECT COUNT(*) FROM Agentur_KU_Kunden").ToString()

        Dim strOutput = RunFromCommandLine("/batchjob=TESTJOB")

        Assert.Contains(strExpected, strOutput)
        ' The job's result is also stored in its row.
        Assert.Equal(strExpected, Scalar("SELECT BJ_LastRunResult FROM Config_BJ_BatchJobs WHERE BJ_ID = 'TESTJOB'"))
    End Sub

    ' --- rules and error paths that the jobs rest on ----------------------------------------------

    <Fact>
    Public Sub StaticRecipientListKeepsItsRecords()
        Dim oTable As New DataTable
        oTable.Columns.Add("KU_MgNr")
        oTable.Rows.Add("KP1")
        ' A static list names recipients by key only; RecipientTable tells which table the keys
        ' belong to.
        oTable.Rows.Add("KP2")
        AddCustomer("KP1", "Kampagne")
        AddCustomer("KP2", "Kampagne")
        Dim oCampaign As New clCampaign(moDataBlock) With {.RecipientSource = clCampaign.enRecipientSource.List, .RecipientTable = "10"}
        oCampaign.SetRecipientDataTable(oTable)
        Assert.Equal({"KP1", "KP2"}, oCampaign.GetRecipients().Select(Function(o) o.Key).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub TagCampaignTagsEachRecipient()
        AddCustomer("TG1", "Markiert")
        AddCustomer("TG2", "Markiert")
        ' Removes tags left by earlier runs, so the count below reflects this run.
        Exec("DELETE FROM Agentur_HI_HI WHERE HI_Customer IN ('TG1', 'TG2')")
        Dim oCampaign As New clCampaign(moDataBlock) With {
            .RecipientTable = "10", .RecipientSource = clCampaign.enRecipientSource.SQL,
            .RecipientQuery = "SELECT KU_MgNr, KU_Owner FROM Agentur_KU_Kunden WHERE KU_Name = 'Markiert'",
            .Action = clCampaign.enCampaignAction.enCreateTag,
            .MiscSettings = New clCampaign.clMiscSettings(Nothing) With {.TagType = "VIP", .TagComment = "Kampagne"}.GetXml()}
        oCampaign.Run(Nothing)
        ' One VIP tag per recipient: two customers give 2.
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM Agentur_HI_HI WHERE HI_Type = 'VIP' AND HI_Customer IN ('TG1', 'TG2')")))
    End Sub

    <Fact>
    Public Sub BatchJobRefusesACampaignOfAnotherKind()
        ' A print campaign, saved so the batch job can load it by key.
        Dim oCampaign As New clCampaign(moDataBlock) With {
            .Key = xtbl.KP.Table.GetCounterValue(moDataBlock), .Name = "Druck", .Action = clCampaign.enCampaignAction.enPrintReport}
        oCampaign.Save()
        Dim oParams As New clXMLPropBag()
        oParams.SetXMLValue("Kampagne_ausfuehren", clBatchJob.BatchJobParamRunCampaign, oCampaign.Key)
        Dim strResult = clBatchJob.ExecuteBatchJob(New clVBA(moDataBlock, "Test"), "Kampagne_ausfuehren", "", oParams.XML)
        ' The batch job returns its refusal as text instead of throwing.
        Assert.Contains("falschen Kampagnentyp", strResult)
    End Sub

    <Fact>
    Public Sub MailWithoutSmtpServerFails()
        UseSmtpServer("")
        Using oMail = mdEMail.CreateMail("absender@example.org", "kunde@example.org", "", "Betreff", "Text")
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() mdEMail.SendMail(oMail, Nothing, Nothing, Nothing))
            ' The message naming SMTPServer sits on the inner exception.
            Assert.Contains("SMTPServer", ex.InnerException.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ImportWithoutRightToAddAddsNothing()
        Exec("DELETE FROM Agentur_KU_Kunden WHERE KU_MgNr = 'IM3'")
        Dim strFile = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_import2.csv")
        File.WriteAllText(strFile, "KU_MgNr;KU_Name" & vbCrLf & "IM3;Muster" & vbCrLf)
        ' Without the right to add, IM3 must not be inserted, yet the import itself must succeed,
        ' as ImportCsv asserts.
        ImportCsv(strFile, False)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM Agentur_KU_Kunden WHERE KU_MgNr = 'IM3'")))
    End Sub

    <Fact>
    Public Sub ScriptOfAMissingModuleIsNotFound()
        Dim oVBA As New clVBA(moDataBlock, "Test")
        ' ToString includes inner exceptions, so the text is found anywhere in the chain.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() oVBA.ExecuteScript("33/Fehlt", "Name", "SC1"))
        Assert.Contains("nicht gefunden", ex.ToString())
    End Sub

    ' --- helpers --------------------------------------------------------------------------------

    ''' <summary>What frmImport does with a chosen file: read, assign columns by field name, import.</summary>
    Private Function ImportCsv(strFile As String, bAllowAdd As Boolean) As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        ' Decimal point and quote come from the settings.
        Dim oCsv As New clCSVImport With {.FileName = strFile, .Delimiter = ";", .HasHeader = True,
                                          .DecimalPoint = Settings.DBProps.CSvOutputDecimalPoint.Value, .Quote = Settings.DBProps.CSvOutputQuote.Value}
        oCsv.Parse(moDataBlock)
        Dim dictColumns = clImport.AutoAssignColumns(moDataBlock, oCsv.Recordset)
        Dim dictRights As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        ' One rights entry per table that any assigned column belongs to; bAllowAdd applies to all
        ' of them at once.
        For Each strFieldID In dictColumns.Values
            Dim oTable = moDataBlock.FieldMap(strFieldID).Table
            If Not dictRights.ContainsKey(oTable) Then dictRights.Add(oTable, New clImport.clImportRights(bAllowAdd, True))
        Next
        ' The progress callback is sized to the number of parsed rows, and the import must report
        ' success.
        Assert.True(clImport.ImportData(moDataBlock, dictRights, oCsv.Recordset, dictColumns, New clProgressCallback(oCsv.Recordset.Rows.Count), "", False, New clImport.clImportConfiguration()))
        Return dictRights
    End Function

    Private Shared Sub UseSmtpServer(strServer As String)
        ' Writes the default SMTP setting with the given server and a fixed sender into the global
        ' setting, which later sends read.
        Dim oSettings As New clSettings.clSMTPSettings()
        With oSettings.GetDefaultSetting()
            .Server = strServer
            .From = "agentur@example.org"
        End With
        Settings.DBProps.SMTPSettings.Value = oSettings.ToXML()
    End Sub

    ''' <summary>Runs the console jobs of the start (clSystemBoot) for these switches, without ending the process.</summary>
    Private Shared Function RunFromCommandLine(ParamArray arrSwitches As String()) As String
        ' The command line and the error writer are global, so both are saved and restored in
        ' Finally, even when the job throws.
        Dim oSaved = CommandLine, oSavedError = Console.Error
        Dim oOutput As New StringWriter
        Try
            ' The program name comes first, as in a real command line, followed by the switches.
            CommandLine = New clCommandLineArgs({"eAgentur.exe"}.Concat(arrSwitches))
            Console.SetError(oOutput)
            ' RunConsoleJobs is private, so reflection calls it with a freshly opened data block;
            ' the function returns its error output.
            GetType(clSystemBoot).GetMethod("RunConsoleJobs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {TestDatabase.Open()})
        Finally
            Console.SetError(oSavedError)
            CommandLine = oSaved
        End Try
        Return oOutput.ToString()
    End Function

    ''' <summary>A tiny SMTP server on 127.0.0.1 that takes one mail and keeps the whole dialogue.</summary>
    Private NotInheritable Class LocalSmtpServer
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the operating system choose a free port; Port reads the chosen one after
        ''' Start.
        ''' </summary>
        Private ReadOnly moListener As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly moDialogue As Task(Of String)

        Public Sub New()
            moListener.Start()
            ' Serve waits on a worker thread for the mail client's single connection.
            moDialogue = Task.Run(AddressOf Serve)
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(moListener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Function WaitForMail() As String
            ' Twenty seconds at most, so a mail that never arrives fails the test instead of
            ' hanging it.
            Assert.True(moDialogue.Wait(20000), "no mail received")
            Return moDialogue.Result
        End Function

        Private Function Serve() As String
            Dim oText As New Text.StringBuilder
            Using oClient = moListener.AcceptTcpClient(), oStream = oClient.GetStream()
                Dim oReader As New StreamReader(oStream, Text.Encoding.ASCII)
                Dim oWriter As New StreamWriter(oStream, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                ' The client waits for this greeting before sending EHLO.
                oWriter.WriteLine("220 localhost ESMTP")
                Do
                    Dim strLine = oReader.ReadLine()
                    If strLine Is Nothing Then Exit Do
                    oText.AppendLine(strLine)
                    Dim strCommand = strLine.ToUpperInvariant()
                    If strCommand.StartsWith("EHLO") OrElse strCommand.StartsWith("HELO") Then
                        ' Answers with a single 250 line and advertises no extensions.
                        oWriter.WriteLine("250 localhost")
                    ElseIf strCommand.StartsWith("DATA") Then
                        oWriter.WriteLine("354 go ahead")
                        Do
                            strLine = oReader.ReadLine()
                            ' The message ends at a line holding only a dot; lines are kept
                            ' exactly as received.
                            If strLine Is Nothing OrElse strLine = "." Then Exit Do
                            oText.AppendLine(strLine)
                        Loop
                        oWriter.WriteLine("250 queued")
                        ' The dialogue ends after the first mail. A later QUIT is not read, and
                        ' the connection closes when the Using block ends.
                        Exit Do
                    ElseIf strCommand.StartsWith("QUIT") Then
                        oWriter.WriteLine("221 bye")
                        Exit Do
                    Else
                        ' MAIL FROM, RCPT TO and any other command are simply accepted.
                        oWriter.WriteLine("250 ok")
                    End If
                Loop
            End Using
            Return oText.ToString()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener frees the port; a Serve still waiting in AcceptTcpClient then
            ' ends with an exception.
            moListener.Stop()
        End Sub
    End Class
End Class
