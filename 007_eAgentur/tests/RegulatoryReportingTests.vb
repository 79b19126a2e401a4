' Builds regulatory reports (Bundesbank InvV, AIFMD, CRS) and KiStAM requests against a test
' database, then checks the files and spool entries they produce. NewRow is the base helper: the
' other helpers use it to save address, fund, company, report header, plan and report-item rows
' that link to each other by key. Each report test saves a company row and its funds, a header
' linked to them, and usually a report template row. It then calls clReporting.CreateDatei and
' reads the archived file back. The KiStAM tests share the BZSt access setting and the database
' flag UseNewAddresses, and set that flag back to "0" in a Finally block.
Imports garveLin.mdFieldmap
Imports System.Xml.Linq

''' <summary>
''' Regulatory reports (BBk InvV, AIFMD, CRS) as the reporting frames create their files
''' (clReporting.CreateDatei with the frame's recipient), and the KiStAM request as the campaign
''' action queues it.
''' </summary>
Public Class RegulatoryReportingTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test calls TestDatabase.Open once for
    ''' this field.
    ''' </summary>
    Private ReadOnly moDB As clDataBlock = TestDatabase.Open()

    ' Saves a new row of the table with the given field/value pairs.
    Private Function NewRow(oTable As TableMap.Entry, ParamArray arrFields() As Object) As clRowData
        ' The fields come as alternating name/value pairs, so an odd count fails on arrFields(i +
        ' 1). The row is saved only after owner and key are filled in.
        Dim rd As New clRowData(oTable)
        rd.Status = clRowData.enRowStatus.enPreparedForAdding
        For i = 0 To arrFields.Length - 1 Step 2
            rd.SetFieldData(CStr(arrFields(i)), arrFields(i + 1))
        Next
        ' A pair may set the owner or key itself; the table default and the auto counter fill in
        ' only what the pairs left empty.
        If String.IsNullOrEmpty(rd.Owner) Then rd.Owner = oTable.DefaultOwner()
        If String.IsNullOrEmpty(rd.Key) Then rd.SetAutoCounterKey(oTable, moDB)
        rd.Save(moDB)
        Return rd
    End Function

    Private Function NewAddress(strFirma As String) As clRowData
        ' Every address gets the same street, postcode, city and country; only the company name
        ' passed in differs.
        Return NewRow(xtbl.AD.Table, "B0870", strFirma, "B0807", "Taunusanlage 1", "B0809", "60329", "B0810", "Frankfurt", "B0808", "DE")
    End Function

    ' A report header of the company for the recipient, with one report item per fund (through its plan).
    Private Function NewHeader(rdGS As clRowData, strRecipient As String, strPeriod As String, strType As String, strContactName As String, ParamArray arrFunds() As String) As clRowData
        ' The contact name comes from the caller, so a test can pass "" and check that a delivery
        ' without a contact is refused.
        Dim rdMK = NewRow(xtbl.MK.Table, "Q3800", strPeriod, "Q362A", rdGS.Key, "Q3815", strRecipient, "Q3806", strContactName, "Q3807", "069 1",
                          "Q3809", "069 2", "Q3808", "meldewesen@example.org", "Q3805", "X1", "Q3811", "Herr", "Q3812", "Max", "Q3810", "Meldewesen")
        For Each strFonds In arrFunds
            ' One plan row per fund, saved under the header's owner; the report-item row below
            ' links the header key to that plan key.
            Dim rdPL = NewRow(xtbl.PL.Table, "P0621", strFonds, "P06Q2", strType, "P0999", rdMK.Owner)
            NewRow(xtbl.ML.Table, "Q06Q3", rdMK.Key, "Q0999", rdMK.Owner, "Q06P0", rdPL.Key)
        Next
        Return rdMK
    End Function

    Private Sub NewFund(strFonds As String, strBundesbankID As String)
        ' The fund's own address is a new address named "Fonds " plus the fund name, linked
        ' through its key.
        NewRow(xtbl.PR.Table, "21000", strFonds, "21999", strFonds, "21858", strBundesbankID, "216B0", NewAddress("Fonds " & strFonds).Key)
    End Sub

    ' The report template that is archived with each file (the program downloads it otherwise).
    Private Sub NewReportTemplate(strName As String)
        NewRow(xtbl.RE.Table, "90001", strName, "90801", 2, "90003", "SELECT ML_ID FROM AIFM_ML_Meldungen")
    End Sub

    Private Function ReadFile(strPath As String) As String
        ' CreateDatei returns a path in archive storage, so the file is read through
        ' clArchiveStorage and decoded as UTF-8.
        Return Text.Encoding.UTF8.GetString(clArchiveStorage.ReadAllBytes(strPath))
    End Function

    ' The BZSt access data of the KiStAM configuration dialog.
    Private Sub SetBZStAccess()
        ' The account ID "1234567890" is the value KiStAMRequestWithoutBirthDateIsRefused passes
        ' to the clKiStAMManager constructor.
        Settings.DBProps.KiStAMAccountConfiguration.StringValue = New clKiStAMManager.clElmaAccountConfiguration With {
            .KiStAvDL_AccountID = "1234567890", .KiStAvDL_BZStNr = "BZ123456789", .KiStAvDL_Zulassungsnummer = "12345678901", .KiStAvDL_Zulassungsname = "Test KVG"}.ToXML()
    End Sub

    ' The setting is read from the database on every use; the test sets it as data and puts it back.
    Private Sub SetUseNewAddresses(strValue As String)
        ' Resetting to "0" in Finally keeps a failed assert from leaving the flag set in the
        ' database.
        moDB.GetDataEngine().ExecLayer.ExecuteWithParameters("UPDATE Config_PM_Parameters SET PM_Value = @value WHERE PM_Key = 'UseNewAddresses'",
                                                             {New Npgsql.NpgsqlParameter("value", strValue)})
    End Sub

    ' A contract of the fund whose holder is a person with a new-style address; returns the address and the contract.
    Private Function NewKiStAMContract(strFonds As String, dBirth As Date?) As clRowData()
        NewRow(xtbl.PR.Table, "21000", strFonds, "21999", strFonds, "21883", "12345678901", "21884", "Test KVG")
        Dim rdAD = NewRow(xtbl.AD.Table, "B0805", "Mustermann", "B0804", "Erika", "B0833", dBirth, "B0807", "Hauptstr. 1", "B0809", "60311", "B0810", "Frankfurt", "B0808", "DE")
        Dim rdKU = NewRow(xtbl.KU.Table, "106B0", rdAD.Key)
        ' Index 0 is the person's address, which the spool rows are looked up by; index 1 is the
        ' contract that the campaign runs on.
        Return {rdAD, NewRow(xtbl.VT.Table, xtbl.VT.ProduktName, strFonds, xtbl.VT.MgNr, rdKU.Key, xtbl.VT.t20t10owner, rdKU.Owner, xtbl.VT.Owner, strFonds)}
    End Function

    ' Runs the campaign action "Verträge zur KiStAM-Anfrage hinzufügen" for the contract.
    Private Sub RunKiStAMCampaign(riContract As clRowIdentifier)
        ' The one contract is passed as a one-item list, and the recipient source is set to List
        ' so the action works on that list.
        clCampaign.DoAction(moDB, New clProgressCallback(1), Nothing, New List(Of clRowIdentifier) From {riContract}, clCampaign.enCampaignAction.enAddContractsToKiStAMQuery,
                            True, "20", False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, False, Nothing, False, Nothing, Nothing,
                            Nothing, Nothing, Nothing, clCampaign.enRecipientSource.List)
    End Sub

    Private Function GetSpoolRows(rdPerson As clRowData) As DataTable
        ' Spool entries are found by their source object, the person's full identifier.
        Return moDB.GetDataEngine().ExecLayer.ExecuteDataTable("SELECT SP_JobStatus, SP_AdditionalInfos FROM Config_SP_Spool WHERE SP_QuellobjektID = @person",
                                                           {New Npgsql.NpgsqlParameter("person", rdPerson.Identifier.FullID)})
    End Function

    <Fact>
    Public Sub BBkInvVReportForTwoFundsPassesItsSchema()
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234567", "2A6B0", NewAddress("Test KVG").Key)
        NewFund("FONDSA", "7654321")
        NewFund("FONDSB", "7654322")
        Dim rdMK = NewHeader(rdGS, clReporting.BBk_InvV, "2024M06", "10391", "Muster", "FONDSA", "FONDSB")
        NewReportTemplate("InvV_Meldung")

        ' For this file, CreateDatei receives the same recipient constant that the header was
        ' saved with.
        Dim strFile = clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.BBk_InvV)

        ' The expected name joins the company number 1234567 with the last day of period 2024M06,
        ' giving 20240630.
        Assert.EndsWith("IFS.P.M.1234567.20240630.000.xml", strFile)
        Dim strXml = ReadFile(strFile)
        Dim xDoc = XDocument.Parse(strXml)
        ' There must be one MELDUNG per fund, in fund order, each carrying the Bundesbank ID given
        ' in NewFund. Names are matched by LocalName so the XML namespace does not matter.
        Assert.Equal({"7654321", "7654322"}, xDoc.Root.Elements().Where(Function(x) x.Name.LocalName = "MELDUNG").
                     Select(Function(x) x.Descendants().First(Function(d) d.Name.LocalName = "BBK_INSTITUTS_ID").Value))
        ' The schema check uses a reporting object built from the same company, header and report
        ' items as the file.
        Dim oReporting As New clReportingInvV1039x(moDB, Nothing, rdGS, rdMK, clReporting.GetReports(moDB, rdMK, Nothing).ToArray)
        Assert.True(oReporting.CheckContent(strXml).NoErrors)
    End Sub

    <Fact>
    Public Sub AIFMDReportIsBuilt()
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234568", "2A6B0", NewAddress("Test AIFM").Key)
        NewFund("FONDSC", "7654323")
        ' The header's recipient is ESMA_DE, while the file is created as AIFMD. One template
        ' exists for the manager and one for the fund.
        Dim rdMK = NewHeader(rdGS, clReporting.ESMA_DE, "2024Q2", "AIFMD", "Muster", "FONDSC")
        NewReportTemplate("AIFMD_Meldung_AIFM")
        NewReportTemplate("AIFMD_Meldung_AIF")

        Dim strFile = clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.AIFMD)

        ' The file name holds the company key and the period 2024Q2, followed by "DE_".
        Assert.Contains("AIF_" & rdGS.Key & "_2024Q2_DE_", strFile)
        Assert.NotEmpty(clArchiveStorage.ReadAllBytes(strFile))
    End Sub

    <Fact>
    Public Sub CRSReportFileIsBuiltForTwoAccounts()
        SetBZStAccess()
        ' This gives country AT the year 2016; AT is also each account holder's tax country below.
        NewRow(xtbl.LD.Table, "08000", "AT", "08805", "2016")
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234569", "2A6B0", NewAddress("Test CRS KVG").Key)
        NewFund("FONDSR", "7654324")
        Dim rdMK = NewHeader(rdGS, clReporting.CRS_DE, "2024", "CRS", "Muster", "FONDSR")
        ' One fund gives exactly one report item, and both accounts are saved under it.
        Dim rdML = clReporting.GetReports(moDB, rdMK, Nothing).Single()
        For Each strAccount In {"DE0001", "DE0002"}
            Dim rdMD = NewRow(xtbl.MD.Table, "Q46Q0", rdML.Key, "Q4114", strAccount, "Q4118", 1000D, "Q4119", "EUR")
            NewRow(xtbl.MS.Table, "Q66Q4", rdMD.Key, "Q6001", True, "Q6002", "12345678", "Q6003", "AT", "Q6004", "Max", "Q6005", "Inhaber " & strAccount,
                   "Q6006", True, "Q6010", "AT", "Q6011", "Ring 1", "Q6013", New Date(1970, 1, 1))
        Next
        NewReportTemplate("CRS_Meldung")

        Dim strFile = clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.BZSt_CRS)

        Dim xDoc = XDocument.Parse(ReadFile(strFile))
        ' Both account numbers must appear in the order they were saved.
        Assert.Equal({"DE0001", "DE0002"}, xDoc.Descendants().Where(Function(x) x.Name.LocalName = "AccountNumber").Select(Function(x) x.Value))
    End Sub

    <Fact>
    Public Sub KiStAMRequestIsBuiltForAPerson()
        SetBZStAccess()
        Dim arrRows = NewKiStAMContract("FONDSK", New Date(1970, 5, 1))
        SetUseNewAddresses("1")
        Try
            RunKiStAMCampaign(arrRows(1).Identifier)

            Dim oSpool = GetSpoolRows(arrRows(0))
            ' Exactly one spool entry must exist for the person, still at status 100.
            Assert.Equal("100 - Noch nicht übertragen", CStr(oSpool.Rows.Cast(Of DataRow).Single()("SP_JobStatus")))
            Dim oRequest As New clKiStAMManager.clKiStAMPersonRequest(CStr(oSpool.Rows(0)("SP_AdditionalInfos")))
            ' The street "Hauptstr. 1" is split into "Hauptstr." and "1". The account ID
            ' "12345678901" is the value saved in the fund row.
            Assert.Equal({"Mustermann", "Hauptstr.", "1", "12345678901"}, {oRequest.Nachname, oRequest.Strasse, oRequest.Hausnummer, oRequest.AnfragendeGesellschaftKiStaAccountID})
            Assert.Equal(New Date(1970, 5, 1), oRequest.GebDatum.Value)
        Finally
            SetUseNewAddresses("0")
        End Try
    End Sub

    <Fact>
    Public Sub BBkDeliveryWithoutContactNameIsNotCreated()
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234570", "2A6B0", NewAddress("Test KVG ohne Kontakt").Key)
        NewFund("FONDSD", "7654325")
        Dim rdMK = NewHeader(rdGS, clReporting.BBk_InvV, "2024M07", "10391", "", "FONDSD")

        ' With an empty contact name, CreateDatei returns Nothing and writes no file.
        Assert.Null(clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.BBk_InvV))
    End Sub

    <Fact>
    Public Sub KiStAMRequestWithoutBirthDateIsRefused()
        SetBZStAccess()
        Dim arrRows = NewKiStAMContract("FONDSL", Nothing)
        SetUseNewAddresses("1")
        Try
            Dim oManager As New clKiStAMManager(moDB, "1234567890")
            ' Without a birth date, the request throws and leaves no spool entry for the person.
            Assert.Throws(Of mimevel.common.Exceptions.MimevelException)(Sub() oManager.AddSingleRequestToQueue(moDB, Meldewesen.clElmaKiStAM.enAbfrageart.KiStAm, False, arrRows(1).Identifier))
            Assert.Equal(0, GetSpoolRows(arrRows(0)).Rows.Count)
        Finally
            SetUseNewAddresses("0")
        End Try
    End Sub

    <Fact>
    Public Sub CRSTaxCountriesMustTakePartInThePeriod()
        NewRow(xtbl.LD.Table, "08000", "FR", "08805", "2017")
        NewRow(xtbl.LD.Table, "08000", "US")
        ' FR, saved with 2017, counts for 2017 but not for 2016. The list "FR,US" fails for 2024
        ' because US was saved without a year.
        Assert.True(clReportingCRS.CheckCRSCountry(moDB, "FR", "2017"))
        Assert.False(clReportingCRS.CheckCRSCountry(moDB, "FR", "2016"))
        Assert.False(clReportingCRS.CheckCRSCountry(moDB, "FR,US", "2024"))
    End Sub

    <Fact>
    Public Sub InvVSchemeChangesWithDecember2025()
        ' The switch falls between 2025M11 and 2025M12 and still holds across the year boundary
        ' into 2026M01.
        Assert.False(clReportingInvV1039x.IsNewScheme("2025M11"))
        Assert.True(clReportingInvV1039x.IsNewScheme("2025M12"))
        Assert.True(clReportingInvV1039x.IsNewScheme("2026M01"))
    End Sub
End Class
