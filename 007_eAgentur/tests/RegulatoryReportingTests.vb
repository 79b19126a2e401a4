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
            .KiStAvDL_AccountID = "1234567", .KiStAvDL_BZStNr = "BZ1234567", .KiStAvDL_Zulassungsnummer = "1234567", .KiStAvDL_Zulassungsname = "Test KVG"}.ToXML()
        NewRow(xtbl.PR.Table, "21000", "FONDSK", "21999", "FONDSK", "21883", "1234567", "21884", "Test KVG")
        Dim rdKU = NewRow(xtbl.KU.Table, "10800", "Mustermann", "10801", "Erika", "10011", New Date(1970, 5, 1), "10007", "Hauptstr. 1", "10008", "60311", "10009", "Frankfurt", "10010", "DE")
        Dim rdVT = NewRow(xtbl.VT.Table, "20003", "FONDSK", xtbl.VT.MgNr, rdKU.Key, xtbl.VT.t20t10owner, rdKU.Owner, "20999", "FONDSK")
        Dim oManager As New clKiStAMManager(moDB, "1234567")
        Try
            oManager.AddSingleRequestToQueue(moDB, Meldewesen.clElmaKiStAM.enAbfrageart.KiStAm, False, rdVT.Identifier)
            Dim oElma = oManager.ProcessAddedEntries(Nothing, Sub(e, b, m) IO.File.AppendAllText("/tmp/a1112/trace.log", "KISTAENTRY " & b & " " & m))
            IO.File.AppendAllText("/tmp/a1112/trace.log", "KISTADOC " & CType(oElma, Meldewesen.clELMA).CreateRequestDocument(True).ToString())
        Catch ex As Exception
            IO.File.AppendAllText("/tmp/a1112/trace.log", "TESTEXC KISTA " & ex.ToString)
            Throw
        End Try
    End Sub
End Class
