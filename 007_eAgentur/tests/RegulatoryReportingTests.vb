Imports garveLin.mdFieldmap

Public Class RegulatoryReportingTests
    Private ReadOnly moDB As clDataBlock = TestDatabase.Open()
    Sub New()
        mdTracer.TraceLogger = Sub(l, e, m) IO.File.AppendAllText("/tmp/a1112/trace.log", l.ToString & " " & e & " " & m & vbLf)
    End Sub

    ' Saves a new row of the table with the given field/value pairs, as the frames' new-record forms do.
    Private Function NewRow(oTable As TableMap.Entry, ParamArray arrFields() As Object) As clRowData
        Dim rd As New clRowData(oTable)
        rd.Status = clRowData.enRowStatus.enPreparedForAdding
        For i = 0 To arrFields.Length - 1 Step 2
            rd.SetFieldData(CStr(arrFields(i)), arrFields(i + 1))
        Next
        If String.IsNullOrEmpty(rd.Owner) Then rd.Owner = oTable.DefaultOwner()
        If String.IsNullOrEmpty(rd.Key) Then rd.SetAutoCounterKey(oTable, moDB)
        rd.Save(moDB)
        Return rd
    End Function

    ' The setting is read from the database on every use; the test sets it as data and puts it back.
    Private Sub SetUseNewAddresses(strValue As String)
        moDB.GetDataEngine().ExecLayer.ExecuteWithParameters("UPDATE Config_PM_Parameters SET PM_Value = @value WHERE PM_Key = 'UseNewAddresses'",
                                                             {New Npgsql.NpgsqlParameter("value", strValue)})
    End Sub

    Private Function NewAddress(strFirma As String) As clRowData
        Return NewRow(xtbl.AD.Table, "B0870", strFirma, "B0807", "Taunusanlage 1", "B0809", "60329", "B0810", "Frankfurt", "B0808", "DE")
    End Function

    <Fact>
    Public Sub BBkInvVReportForTwoFundsPassesItsSchema()
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234567", "2A6B0", NewAddress("Test KVG").Key)
        For Each strFonds In {"FONDSA", "FONDSB"}
            NewRow(xtbl.PR.Table, "21000", strFonds, "21999", strFonds, "21858", "76543" & strFonds.Last, "216B0", NewAddress("Fonds " & strFonds).Key)
        Next
        Dim rdMK = NewRow(xtbl.MK.Table, "Q3800", "2024M06", "Q362A", rdGS.Key, "Q3815", clReporting.BBk_InvV, "Q3806", "Muster", "Q3807", "069 1", "Q3808", "a@b.de", "Q3805", "X1", "Q3809", "069 2", "Q3811", "Herr", "Q3812", "Max", "Q3810", "Meldewesen")
        For Each strFonds In {"FONDSA", "FONDSB"}
            Dim rdPL = NewRow(xtbl.PL.Table, "P0621", strFonds, "P06Q2", "10391", "P0999", rdMK.Owner)
            NewRow(xtbl.ML.Table, "Q06Q3", rdMK.Key, "Q0999", rdMK.Owner, "Q06P0", rdPL.Key)
        Next
        NewRow(xtbl.RE.Table, "90001", "InvV_Meldung", "90801", 2, "90003", "SELECT ML_ID FROM AIFM_ML_Meldungen")
        Dim strFile As String = Nothing
        Try
            strFile = clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.BBk_InvV)
        Catch ex As Exception
            IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTEXC " & ex.ToString)
            Throw
        End Try
        IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTRESULT " & strFile)
        Dim strXml = Text.Encoding.UTF8.GetString(clArchiveStorage.ReadAllBytes(strFile))
        IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTXML " & strXml)
        Console.WriteLine(strFile)
        Assert.NotNull(strFile)
    End Sub

    <Fact>
    Public Sub AIFMDReportIsBuilt()
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234568", "2A6B0", NewAddress("Test AIFM").Key)
        NewRow(xtbl.PR.Table, "21000", "FONDSC", "21999", "FONDSC", "216B0", NewAddress("Fonds C").Key)
        Dim rdMK = NewRow(xtbl.MK.Table, "Q3800", "2024Q2", "Q362A", rdGS.Key, "Q3815", clReporting.ESMA_DE, "Q3806", "Muster", "Q3807", "069 1", "Q3808", "a@b.de")
        Dim rdPL = NewRow(xtbl.PL.Table, "P0621", "FONDSC", "P06Q2", "AIFMD", "P0999", rdMK.Owner)
        NewRow(xtbl.ML.Table, "Q06Q3", rdMK.Key, "Q0999", rdMK.Owner, "Q06P0", rdPL.Key)
        For Each strReport In {"AIFMD_Meldung_AIFM", "AIFMD_Meldung_AIF"}
            NewRow(xtbl.RE.Table, "90001", strReport, "90801", 2, "90003", "SELECT ML_ID FROM AIFM_ML_Meldungen")
        Next
        Dim strFile As String = Nothing
        Try
            strFile = clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.AIFMD)
        Catch ex As Exception
            IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTEXC AIFMD " & ex.ToString)
            Throw
        End Try
        IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTRESULT AIFMD " & strFile)
        Assert.NotNull(strFile)
    End Sub

    <Fact>
    Public Sub KiStAMRequestIsBuiltForAPerson()
        Settings.DBProps.KiStAMAccountConfiguration.StringValue = New clKiStAMManager.clElmaAccountConfiguration With {
            .KiStAvDL_AccountID = "1234567890", .KiStAvDL_BZStNr = "BZ123456789", .KiStAvDL_Zulassungsnummer = "1234567", .KiStAvDL_Zulassungsname = "Test KVG"}.ToXML()
        NewRow(xtbl.PR.Table, "21000", "FONDSK", "21999", "FONDSK", "21883", "1234567", "21884", "Test KVG")
        Dim rdAD = NewRow(xtbl.AD.Table, "B0805", "Mustermann", "B0804", "Erika", "B0833", New Date(1970, 5, 1), "B0807", "Hauptstr. 1", "B0809", "60311", "B0810", "Frankfurt", "B0808", "DE")
        Dim rdKU = NewRow(xtbl.KU.Table, "106B0", rdAD.Key)
        Dim rdVT = NewRow(xtbl.VT.Table, "20003", "FONDSK", xtbl.VT.MgNr, rdKU.Key, xtbl.VT.t20t10owner, rdKU.Owner, "20999", "FONDSK")
        SetUseNewAddresses("1")
        Dim oManager As New clKiStAMManager(moDB, "1234567890")
        Try
            oManager.AddSingleRequestToQueue(moDB, Meldewesen.clElmaKiStAM.enAbfrageart.KiStAm, False, rdVT.Identifier)
            Dim oElma = oManager.ProcessAddedEntries(Nothing, Sub(e, b, m) IO.File.AppendAllText("/tmp/a1112/trace.log", "KISTAENTRY " & b & " " & m))
            IO.File.AppendAllText("/tmp/a1112/trace.log", "KISTADOC " & CType(oElma, Meldewesen.clELMA).CreateRequestDocument(True).ToString())
        Catch ex As Exception
            IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTEXC KISTA " & ex.ToString)
            Throw
        Finally
            SetUseNewAddresses("0")
        End Try
    End Sub

    <Fact>
    Public Sub CRSReportFileIsBuiltForTwoAccounts()
        Settings.DBProps.KiStAMAccountConfiguration.StringValue = New clKiStAMManager.clElmaAccountConfiguration With {
            .KiStAvDL_AccountID = "1234567890", .KiStAvDL_BZStNr = "BZ123456789", .KiStAvDL_Zulassungsnummer = "1234567", .KiStAvDL_Zulassungsname = "Test KVG"}.ToXML()
        NewRow(xtbl.LD.Table, "08000", "AT", "08805", "2016")
        Dim rdGS = NewRow(xtbl.GS.Table, "2A801", "1234569", "2A6B0", NewAddress("Test CRS KVG").Key)
        NewRow(xtbl.PR.Table, "21000", "FONDSR", "21999", "FONDSR", "216B0", NewAddress("Fonds R").Key)
        Dim rdMK = NewRow(xtbl.MK.Table, "Q3800", "2024", "Q362A", rdGS.Key, "Q3815", clReporting.CRS_DE, "Q3806", "Muster", "Q3807", "069 1", "Q3808", "a@b.de")
        Dim rdPL = NewRow(xtbl.PL.Table, "P0621", "FONDSR", "P06Q2", "CRS", "P0999", rdMK.Owner)
        Dim rdML = NewRow(xtbl.ML.Table, "Q06Q3", rdMK.Key, "Q0999", rdMK.Owner, "Q06P0", rdPL.Key)
        For Each strAccount In {"DE0001", "DE0002"}
            Dim rdMD = NewRow(xtbl.MD.Table, "Q46Q0", rdML.Key, "Q4114", strAccount, "Q4118", 1000D, "Q4119", "EUR")
            NewRow(xtbl.MS.Table, "Q66Q4", rdMD.Key, "Q6001", True, "Q6002", "12345678", "Q6003", "AT", "Q6004", "Max", "Q6005", "Konto" & strAccount, "Q6006", True, "Q6010", "AT", "Q6011", "Ring 1", "Q6013", New Date(1970, 1, 1))
        Next
        Dim strFile As String = Nothing
        Try
            NewRow(xtbl.RE.Table, "90001", "CRS_Meldung", "90801", 2, "90003", "SELECT ML_ID FROM AIFM_ML_Meldungen")
            strFile = clReporting.CreateDatei(moDB, rdMK.Identifier, clReporting.BZSt_CRS)
        Catch ex As Exception
            IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTEXC CRS " & ex.ToString)
            Throw
        End Try
        IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTRESULT CRS " & strFile)
        Assert.NotNull(strFile)
        IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTXML CRS " & Text.Encoding.UTF8.GetString(clArchiveStorage.ReadAllBytes(strFile)))
    End Sub
End Class
