' Builds pieces of a reporting delivery and handles the data steps around it: a row class maps
' delivery header fields, instance methods assemble the sender and comment XML elements from the
' Gesellschaft and Meldung fields, and shared helpers fetch feedback files, pull exchange rates,
' convert entered values into EUR, write booking and share-booking rows, and copy values from the
' prior month. The instance helpers need Gesellschaft and Meldung set before GetAbsender or
' GetComment run. CalcExRate calls UpdateRates first so the rates it then reads are in the
' database, and SaveItemValues saves the booking row before looking up the linked share booking,
' because an empty booking key is assigned during that save.
Imports System.IO
Imports System.Reflection
Imports mimevel.apiclient
Imports mimevel.apiclient.next.models
Imports mimevel.einvoice
Imports mimevel.interfaces
Imports TaskDialogIcon = garveLin.Net.Tools.TaskDialog.TaskDialogIcon
Imports <xmlns="http://www.bundesbank.de/xmw/2003-01-01">

''' <summary>
''' Base for concrete reports; the public fields are filled by the caller before the XML helpers
''' run, and nothing in this class assigns them.
''' </summary>
Public MustInherit Class clReportingBBk
    Public DataBlock As clDataBlock
    ''' <summary>
    ''' Supplies the firm number, the address and the row identifier that GetAbsender writes into
    ''' the sender block.
    ''' </summary>
    Public Gesellschaft As clCorporation
    Public Konzern As clCorporation
    Public Fonds() As String
    ''' <summary>
    ''' Header row of the delivery; GetAbsender reads its contact fields and GetComment its comment,
    ''' so it must be set before either is called.
    ''' </summary>
    Public Meldung As clBBk


    ''' <summary>
    ''' Protected and empty, so only derived classes can be created and each must fill the public
    ''' fields itself.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' The FieldID attributes tie each property to a field ID of the Q3 table, so changing an ID
    ''' moves the property to another field.
    ''' </summary>
    <TableID("Q3")>
    Public Class clBBk
        Inherits clRowObjectsBase

        Public Sub New()

        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        <FieldID("Q3801")>
        Public Property LieferungKommentar As String
        <FieldID("Q3903")>
        Public Property LieferungErstelltAm As Date
        <FieldID("Q3802")>
        Public Property LieferungTestMeldung As Boolean
        <FieldID("Q3800")>
        Public Property LieferungPeriode As String
        <FieldID("Q3835")>
        Public Property Storno As Boolean
        ''' <summary>
        ''' Has no FieldID and is rebuilt from LieferungPeriode on every read, so it always follows
        ''' the current period text; the second argument is passed as 0.
        ''' </summary>
        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                Return New clCalcTerms(LieferungPeriode, 0)
            End Get
        End Property
        <FieldID("Q3803")>
        Public Property Dateinummer As Integer
        <FieldID("Q3811")>
        Public Property InstKontaktAnrede As String
        <FieldID("Q3812")>
        Public Property InstKontaktVorname As String
        <FieldID("Q3806")>
        Public Property InstKontaktName As String
        <FieldID("Q3807")>
        Public Property InstKontaktTel As String
        <FieldID("Q3809")>
        Public Property InstKontaktTelefax As String
        <FieldID("Q3808")>
        Public Property InstKontaktMail As String
        <FieldID("Q3805")>
        Public Property InstKontaktExtranetID As String
        <FieldID("Q3810")>
        Public Property InstKontaktAbteilung As String
        <FieldID("Q3834")>
        Public Property KorrekturMeldung As Boolean

        ''' <summary>
        ''' Stamps the creation time with the local clock, not UTC, whenever defaults are applied.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            LieferungErstelltAm = Date.Now
        End Sub
    End Class

    ''' <summary>
    ''' Searches the embedded resources of the executing assembly and then of the assembly defining
    ''' the runtime type, so templates embedded only in a derived report's assembly are found too;
    ''' when both hold the same name, the executing assembly wins. A resource matches when its full
    ''' name ends with a dot plus strFilename, e.g. "Vorlage.xml" matches "Reports.Vorlage.xml" but
    ''' not "Reports.AltVorlage.xml". The first hit is returned, the caller owns and must dispose
    ''' the reader, and Nothing means no match.
    ''' </summary>
    Public Function GetReader(strFilename As String) As StreamReader
        For Each oAssembly As Assembly In {Assembly.GetExecutingAssembly(), Me.GetType().Assembly}
            For Each strName As String In oAssembly.GetManifestResourceNames
                If strName.EndsWith("." & strFilename) Then
                    ' The stream is not disposed here; disposing the returned StreamReader closes
                    ' it.
                    Dim oStream As Stream = oAssembly.GetManifestResourceStream(strName)
                    Return New StreamReader(oStream)
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the ABSENDER element; through the imported default XML namespace every literal
    ''' element lands in that namespace. The XComments record the row identifiers of the corporation
    ''' and the delivery header, so a generated file can be traced back to its source rows.
    ''' Overridable so a report can reshape the sender block.
    ''' </summary>
    Protected Overridable Function GetAbsender() As XElement
        ' Only the free-text fields pass through clReporting.FixString; firm number, postcode,
        ' country, phone, fax and extranet ID are written as stored, ANREDE goes through MakeText,
        ' and the name is also cut by Limit to 80.
        Dim Absender As XElement =
            <ABSENDER>
                <%= New XComment("Absender mimevel://" & Gesellschaft.Row.Identifier.ToString) %>
                <FIRMENNR><%= Gesellschaft.FirmenNr %></FIRMENNR>
                <NAME><%= Limit(clReporting.FixString(Gesellschaft.Address.Firma), 80) %></NAME>
                <STRASSE><%= clReporting.FixString(Gesellschaft.Address.Strasse) %></STRASSE>
                <PLZ><%= Gesellschaft.Address.PLZ %></PLZ>
                <ORT><%= clReporting.FixString(Gesellschaft.Address.Wohnort) %></ORT>
                <LAND><%= Gesellschaft.Address.Land %></LAND>
                <KONTAKT>
                    <%= New XComment("Kontaktdaten mimevel://" & Meldung.Row.Identifier.ToString) %>
                    <ANREDE><%= MakeText(Meldung.InstKontaktAnrede) %></ANREDE>
                    <VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></VORNAME>
                    <ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></ZUNAME>
                    <ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></ABTEILUNG>
                    <TELEFON><%= Meldung.InstKontaktTel %></TELEFON>
                    <FAX><%= Meldung.InstKontaktTelefax %></FAX>
                    <EMAIL><%= clReporting.FixString(Meldung.InstKontaktMail) %></EMAIL>
                    <EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></EXTRANET-ID>
                </KONTAKT>
            </ABSENDER>
        Return Absender
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing or empty comment; an embedded Nothing in a VB XML literal adds
    ''' no node, so callers can embed the result directly and the KOMMENTAR element is simply left
    ''' out.
    ''' </summary>
    Protected Function GetComment() As XElement
        If Meldung.LieferungKommentar Is Nothing OrElse Meldung.LieferungKommentar = "" Then
            Return Nothing
        Else
            Dim xeComment As XElement = <KOMMENTAR><%= Meldung.LieferungKommentar %></KOMMENTAR>
            Return xeComment
        End If
    End Function

    ''' <summary>
    ''' Measures the length on the Encode form rather than on the raw text. When that is too long,
    ''' the first nMaxLength - 1 characters of the encoded text are decoded back: an encoded length
    ''' of 85 with a limit of 80 keeps 79 encoded characters. Null or empty input yields
    ''' String.Empty, so callers never get Nothing back.
    ''' </summary>
    Public Overridable Function Limit(strIn As String, nMaxLength As Integer) As String
        If String.IsNullOrEmpty(strIn) Then Return String.Empty
        If Encode(strIn).Length > nMaxLength Then
            Return Decode(Encode(strIn).Substring(0, nMaxLength - 1))
        End If

        Return strIn
    End Function

    ''' <summary>
    ''' Downloads feedback files through clMeldungBBK for the issuer and links each one to its
    ''' matching transmission rows. With a real file system the downloaded names are paths and
    ''' missing files are skipped; otherwise each name is the key of a row in xtbl.FI and that row's
    ''' Designation is used. bConfirmDownload is passed straight to Download.
    ''' </summary>
    Public Shared Sub DownloadFeedback(DataBlock As clDataBlock, riIssuer As clRowIdentifier, Optional bConfirmDownload As Boolean = False)
        Dim arrNewFiles As New List(Of String)
        Dim oBBKFeedback As New clMeldungBBK(clFileTransmission.enTransmissionType.enBbkInvv, riIssuer)
        arrNewFiles = oBBKFeedback.Download(DataBlock, bConfirmDownload)

        If arrNewFiles.Count = 0 Then Exit Sub

        For Each strFN In arrNewFiles
            Dim strOriginalFileName As String = Nothing
            Dim oFileIdentifier As Object = Nothing
            If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                Dim oFI As New FileInfo(strFN)
                If Not oFI.Exists Then
                    Continue For
                End If
                ' Only the part before the first dot is kept, e.g. "ABC123.xml.rsp" gives
                ' "ABC123", which the query below matches as a substring of the stored file
                ' designation.
                strOriginalFileName = oFI.Name.Split("."c)(0)
                ' The stored reference is the path here but the file row's SequenceID in the other
                ' branch, so C6802 holds either kind depending on the storage.
                oFileIdentifier = strFN
            Else
                Dim oFile As New clFile(DataBlock, New clRowIdentifier(strFN, xtbl.FI.Table))
                strOriginalFileName = oFile.Designation.Split("."c)(0)
                oFileIdentifier = oFile.SequenceID
            End If
            ' Joins each transmission row to its file and message header; only headers whose
            ' recipient contains "invv" are considered, and the designation goes in as a parameter
            ' rather than being concatenated.
            Dim strSQLQuery As String = "SELECT * " &
                    "FROM Config_DU_DateiUebertragung " &
                    "INNER JOIN crm_FI_Files ON DU_DocumentPath = FI_Sequence " &
                    "INNER JOIN AIFM_MK_MeldungsKopf ON DU_MeldungsKopfID = MK_ID AND DU_Owner = MK_Owner WHERE " &
                    "MK_Empfaenger LIKE '%invv%' AND FI_Designation LIKE '%' + @Designation + '%'"

            ' Every matching row is updated, so one feedback file can be attached to several
            ' transmissions whose designations contain the same base name.
            For Each oRow As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(strSQLQuery, True, {mdGlobals.DBLayer.NewParameter("Designation", strOriginalFileName)}).Rows
                ' The DataRow is wrapped as a C6 row; status enReady has Save update the existing
                ' row instead of inserting one, as the Save helper below also relies on.
                Dim oDU As New clRowData("C6", oRow)
                oDU.SetFieldData("C6802", oFileIdentifier)
                oDU.Status = clRowData.enRowStatus.enReady
                oDU.Save(DataBlock)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Polls the API for the status of every transmission of one message header and stores the
    ''' status history as a text file per correlation ID. Returns silently when no API access is
    ''' configured; otherwise the closing success message is shown even when no row matched.
    ''' </summary>
    Public Shared Sub DownloadFeedbackNExt(DataBlock As clDataBlock, strMKId As String)
        Dim oSetting = clNExtAPI.GetNExtAccess
        If oSetting Is Nothing Then Exit Sub
        Dim oAPI = New clNExtAPI(DataBlock, oSetting)
        ' Selects the transmission rows of header strMKId whose C6805 passes an IS NOT test
        ' against an empty value.
        Dim oSQLDU As New clSQLQueryNew(xtbl.DU.Table, enSqlFlags.None)
        oSQLDU.Where.AddSimplePart("C66Q3", strMKId)
        oSQLDU.Where.AddSimplePart("C6805", "", (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        For Each oDU In oSQLDU.GetRowDataList(DataBlock)
            Dim oFT As New clFileTransmission(DataBlock, oDU)
            ' A missing correlation ID is looked up by matching the uploaded file name
            ' "designation.type" against the API's list. The list is fetched again for every row
            ' without an ID, and when several uploads share the name, the last one in the list is
            ' the one left stored.
            If IsEmpty(oFT.ParentID) Then
                For Each oMessage In oAPI.GetUploadedFiles
                    If oMessage.dateiname = $"{oFT.FileDesignation}.{oFT.FileType}" Then
                        oFT.ParentID = oMessage.correlationId
                        oFT.Save(DataBlock)
                    End If
                Next
            End If
            ' Rows still without a correlation ID after the lookup are skipped.
            If IsNotEmpty(oFT.ParentID) Then

                Dim arrStatus = oAPI.GetStatusByCorrelationId(oFT.ParentID, clNExtAPI.enNExtQueryOperator.eq)
                Dim strResullt As String = String.Empty

                ' Each status adds three lines and a blank line: the timestamp as dd.MM.yyyy
                ' HH:mm:ss, main and sub type joined by a colon, then the description; two
                ' statuses give eight lines.
                For Each oStatusItem In arrStatus
                    strResullt &= $"{oStatusItem.createdAt.ToString("dd.MM.yyyy HH:mm:ss")}{vbNewLine}"
                    strResullt &= $"{oStatusItem.statusMainTyp}: {oStatusItem.statusSubTyp}{vbNewLine}"
                    strResullt &= $"{oStatusItem.description}{vbNewLine}{vbNewLine}"
                Next

                ' When a row with 7Q800 equal to the correlation ID exists, its file is
                ' overwritten with the full history; otherwise a new row is created.
                Dim oSQLFile As New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
                oSQLFile.Where.AddSimplePart("7Q800", oFT.ParentID)

                If oSQLFile.GetFirstRowData(DataBlock) Is Nothing Then
                    ' A new row gets an autocounter key, the correlation ID as Designation and an
                    ' archive path built from its identifier with a .txt extension. The text is
                    ' written before the row is saved, and the row's SequenceID is then stored in
                    ' the transmission's History.
                    Dim oNewFile As New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.FI.Table))
                    oNewFile.Designation = oFT.ParentID
                    oNewFile.File = mdTools.MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oNewFile.Identifier, "", ".txt"))
                    oNewFile.FileType = "txt"

                    ' Encoding.UTF8.GetBytes writes no byte-order mark.
                    clArchiveStorage.WriteAllBytes(oNewFile.File, System.Text.Encoding.UTF8.GetBytes(MakeText(strResullt)))

                    oNewFile.Save()
                    oFT.History = oNewFile.SequenceID
                    oFT.Save(DataBlock)
                Else
                    ' Only the content is replaced; the transmission's History is not touched in
                    ' this branch.
                    Dim oFile As New clFile(DataBlock, oSQLFile.GetFirstRowData(DataBlock))
                    clArchiveStorage.WriteAllBytes(oFile.File, System.Text.Encoding.UTF8.GetBytes(MakeText(strResullt)))
                End If

            End If
        Next

        ShowInfo(_T("Rückmeldungen abholen"), _T("Die Rückmeldungen wurden erfolgreich abgeholt"))
    End Sub


    ''' <summary>
    ''' Fetches ECB rates for each currency in both directions, EUR to the currency and back, and
    ''' returns the summed count that UpdateRatesDataFeed reports. Feedback goes to lstFeedback when
    ''' one is passed, else to a dialog. Only ExchangeRateArgumentException is caught and shown; the
    ''' count gathered before it is still returned, and other exceptions reach the caller.
    ''' </summary>
    Public Shared Function UpdateRates(oDataBlock As clDataBlock, arrCurrencies As String(), dUpdateDate As Date, Optional oParentForm As clFormWrapper = Nothing, Optional ByRef lstFeedback As List(Of String) = Nothing, Optional oProgress As clProgressCallback = Nothing) As Integer
        Dim nTotal As Integer = 0
        Try
            ' Without a caller's progress a new one is made; the Using block disposes whichever
            ' object is used, including one passed in.
            If oProgress Is Nothing Then oProgress = New clProgressCallback(-1)
            Using oProgress
                ' Two steps per currency, matching the two Increment calls in the loop: three
                ' currencies give a maximum of 6.
                oProgress.ProgressMax = (arrCurrencies.Length * 2)
                oProgress.Message = _T("Hole Wechselkurse")
                If Not oProgress.Running Then
                    oProgress.Start()
                End If
                For Each strCurrency As String In arrCurrencies
                    oProgress.Increment(1, _TF("Hole Wechselkurs {0}/{1}", "EUR", strCurrency))
                    ' The window runs from five days before dUpdateDate up to dUpdateDate, and the
                    ' last argument names the source "ECB".
                    nTotal += clExchangeRateManager.UpdateRatesDataFeed(oDataBlock, oProgress, dUpdateDate.AddDays(-5), dUpdateDate, "EUR", strCurrency, False, "ECB")
                    oProgress.Increment()
                    nTotal += clExchangeRateManager.UpdateRatesDataFeed(oDataBlock, oProgress, dUpdateDate.AddDays(-5), dUpdateDate, strCurrency, "EUR", False, "ECB")
                Next
                ' A zero count still reports success, with a text that has no count in it; a
                ' nonzero count reports how many rates were saved.
                If nTotal = 0 Then
                    If lstFeedback Is Nothing Then
                        ShowInfo(oParentForm, _T("Wechselkurse"), _TF("Wechselkurse erfolgreich abgeholt.", nTotal), , , , TaskDialogIcon.Information)
                    Else
                        lstFeedback.Add(_TF("Wechselkurse erfolgreich abgeholt.", nTotal))
                    End If
                Else
                    If lstFeedback Is Nothing Then
                        ShowInfo(oParentForm, _T("Wechselkurse"), _TF("Es wurden {0} Wechselkurse gespeichert.", nTotal), , , , TaskDialogIcon.Information)
                    Else
                        lstFeedback.Add(_TF("Es wurden {0} Wechselkurse gespeichert.", nTotal))
                    End If

                End If
            End Using
        Catch ExcRate_ex As ExchangeRateArgumentException
            ShowError(oParentForm, ExcRate_ex, ExcRate_ex.Message, True)
        End Try
        Return nTotal
    End Function


    ''' <summary>
    ''' Converts each row's WertEingabe to EUR into WertMeldung, using the ECB rate for the currency
    ''' at the period's last date. A first pass gathers the distinct foreign currencies and
    ''' refreshes their rates, collecting the UpdateRates feedback into a new list so no dialog
    ''' appears. A second pass sets Kurs and WertMeldung per row and finally lists every currency
    ''' without a rate in one warning.
    ''' </summary>
    Public Shared Sub CalcExRate(Data As DataTable, oCalcterm As clCalcTerms, Datablock As clDataBlock, Optional oForm As clFormWrapper = Nothing, Optional oProgress As clProgressCallback = Nothing)
        Dim dateKurs As Date = oCalcterm.LastDate
        Dim lstCurrencies As New List(Of String)

        For Each Row As DataRow In Data.Rows
            Dim strPosition As String = String.Empty
            ' Rows with Position "kryptowert", in any letter case, take no part in the rate
            ' download; the second pass below still converts them.
            If Row.Table.Columns.Contains("Position") Then
                strPosition = MakeText(Row("Position"))
            End If

            If strPosition.ToLower.Equals("kryptowert") Then Continue For


            ' BD_FWCurrency is preferred over Währung when both columns exist; a table with
            ' neither yields an empty currency.
            Dim strFW As String = String.Empty
            If Row.Table.Columns.Contains("BD_FWCurrency") Then
                strFW = MakeText(Row("BD_FWCurrency"))
            ElseIf Row.Table.Columns.Contains("Währung") Then
                strFW = MakeText(Row("Währung"))
            End If
            ' EUR and empty values need no download, and the list check keeps each currency once.
            If IsNotEmpty(strFW) AndAlso strFW <> "EUR" AndAlso Not lstCurrencies.Contains(strFW) Then
                lstCurrencies.Add(strFW)
            End If
        Next

        If lstCurrencies.Count > 0 Then
            UpdateRates(Datablock, lstCurrencies.ToArray, dateKurs, oForm, New List(Of String), oProgress)
        End If

        Dim nPar As Integer = 0
        Dim lstWaehrungsmessage As New List(Of String)
        If oProgress Is Nothing Then oProgress = New clProgressCallback(1)
        ' One progress step per row.
        oProgress.ProgressMax = Data.Rows.Count
        oProgress.ShowDialog()

        If Not oProgress.Running Then oProgress.Start()

        Dim i As Integer = 0
        For Each Row As DataRow In Data.Rows
            Dim oExRate As clExchangeRate

            oProgress.Increment(, _TF("Kurse aktualisieren {0} / {1}", MakeText(i), MakeText(Data.Rows.Count)))
            i += 1

            Dim strFW As String = String.Empty
            If Row.Table.Columns.Contains("BD_FWCurrency") Then
                strFW = MakeText(Row("BD_FWCurrency"))
            ElseIf Row.Table.Columns.Contains("Währung") Then
                strFW = MakeText(Row("Währung"))
            End If

            GetFonds(Datablock, MakeText(Row(Datablock.FieldMap("P1999").RealFieldName)))
            ' Empty currency: an existing positive Kurs is kept and a zero or negative one becomes
            ' 1. EUR: Kurs is 1. Any other currency: the stored strFW-to-EUR rate at dateKurs, or
            ' 1 with a warning when none is found. The lookup runs before the EUR check, so it
            ' also runs for EUR rows.
            If strFW = "" Then
                If MakeDecimal(Row("Kurs")) <= 0 Then Row("Kurs") = 1
            Else
                oExRate = clExchangeRate.GetExchangeRate(Datablock, dateKurs, "ECB", strFW, "EUR")
                If strFW = "EUR" Then
                    Row("Kurs") = 1
                Else
                    Row("Kurs") = If(oExRate Is Nothing, 1, oExRate.Rate)
                    If oExRate Is Nothing Then
                        ' The added hint depends on the date: later than today, before 4 January
                        ' 1999 (the VB literal #1/4/1999# is month/day/year), or otherwise a
                        ' missing currency pair. Equal messages are kept once.
                        Dim strWaehrungsmessage As String = _TF("Für die Währung {0} wurde zum Datum {1} kein Kurs gefunden.", strFW, dateKurs)
                        If dateKurs > Date.Today Then
                            strWaehrungsmessage &= vbNewLine & _T("(Datum liegt in der Zukunft.)")
                        ElseIf dateKurs < #1/4/1999# Then
                            strWaehrungsmessage &= vbNewLine & _T("(Datum liegt zu weit in der Vergangenheit.)")
                        Else
                            strWaehrungsmessage &= vbNewLine & _T("(Für die Währungskombination mit EUR wurde kein Wert gefunden.)")
                        End If
                        If Not lstWaehrungsmessage.Contains(strWaehrungsmessage) Then
                            lstWaehrungsmessage.Add(strWaehrungsmessage)
                        End If
                    End If

                End If
            End If

            ' Example: WertEingabe 200 with Kurs 1.1 gives WertMeldung 220; a missing rate leaves
            ' Kurs at 1, so WertMeldung equals WertEingabe.
            Row("WertMeldung") = MakeDecimal(Row("WertEingabe")) * MakeDecimal(Row("Kurs"))

            ' Cancelling stops after the current row; rows not reached keep their old Kurs and
            ' WertMeldung.
            If oProgress.UserTerminated Then
                Exit For
            End If
        Next
        ' The warning is shown even after a cancel, as long as a currency was missing in the rows
        ' processed.
        If lstWaehrungsmessage.Count > 0 Then
            ShowInfo(oForm, _T("Wechselkurs nicht vorhanden!"), _T("Wechselkurs nicht vorhanden!" & vbNewLine & "Mögliche Gründe sind ein Meldedatum in der Zukunft oder fehlerhafte Währungseinstellungen." & vbNewLine & "Der Wechselkurs wird mit 1,00 gesetzt."), , String.Join(vbNewLine, lstWaehrungsmessage.ToArray), , TaskDialogIcon.Warning)

        End If

        oProgress.Done(True)

    End Sub

    ''' <summary>
    ''' Writes one booking row and its optional share booking, or deletes them. When the
    ''' GOBSEnforceAmountNonZero setting is on and dWert is 0, both rows are deleted if they have
    ''' keys. Otherwise the booking gets EUR, the foreign currency, rate, account, foreign value,
    ''' amount and kind, and it is saved first so a new row has its key before the share booking is
    ''' linked to it. The optional nKurs and nWertFW default to Nothing, which for Decimal is 0.
    ''' </summary>
    Public Shared Sub SaveItemValues(oDataBlock As clDataBlock, rdBD As clRowData, rdAB As clRowData, dDatum As Date, strOwner As String, nKonto As Integer, strDefaultText As String, dWert As Decimal, Optional strFW As String = Nothing, Optional nKurs As Decimal = Nothing, Optional nWertFW As Decimal = Nothing, Optional strKennzeichen As String = Nothing)
        If IsNotEmpty(MakeText(dWert)) Then
            If Not Settings.DBProps.GOBSEnforceAmountNonZero.Value OrElse dWert <> 0 Then
                rdBD.SetFieldData("60664", "EUR")
                rdBD.SetFieldData("60364", strFW)
                rdBD.SetFieldData("60812", nKurs)
                rdBD.SetFieldData("60661", nKonto)
                rdBD.SetFieldData("60811", nWertFW)
                rdBD.SetFieldData("60004", dWert)
                rdBD.SetFieldData("60008", Settings.DBProps.CounterStartNavType.Value)
                rdBD.SetFieldData("60912", strKennzeichen)

                ' Dates and text fill only empty fields, so values already set on rdBD are kept;
                ' 60005 and 60800 both fall back to dDatum.
                If Not rdBD.ContainsField("60005") OrElse rdBD.FieldData("60005").ValueDateNullable Is Nothing Then
                    rdBD.SetFieldData("60005", dDatum)
                End If

                If Not rdBD.ContainsField("60800") OrElse rdBD.FieldData("60800").ValueDateNullable Is Nothing Then
                    rdBD.SetFieldData("60800", dDatum)
                End If

                If Not rdBD.ContainsField("60003") OrElse String.IsNullOrEmpty(rdBD.FieldData("60003").ValueString) Then
                    rdBD.SetFieldData("60003", strDefaultText)
                End If

                ' Save assigns a counter key and strOwner when rdBD has none; rdBD.Key is used
                ' below for the share-booking link and lookup.
                Save(oDataBlock, rdBD, strOwner)

                'ANTEILSBUCHUNG
                Dim bWithAB As Boolean = False
                If rdAB IsNot Nothing Then
                    ' A share booking is wanted when rdAB has a nonzero 8A803 or 8A802 or a
                    ' currency in 8A664; a row with all three empty counts as none.
                    If (rdAB.ContainsField("8A803") AndAlso rdAB.FieldData("8A803").ValueDecimal <> 0) OrElse
                    (rdAB.ContainsField("8A802") AndAlso rdAB.FieldData("8A802").ValueDecimal <> 0) OrElse
                    (rdAB.ContainsField("8A664") AndAlso IsNotEmpty(rdAB.FieldData("8A664").ValueString)) Then
                        bWithAB = True
                    End If
                End If

                ' Any share booking already stored for this booking and owner is found here,
                ' whether or not rdAB came from the database.
                Dim oSQLQueryAB = New clSQLQueryNew(xtbl.AB.Table, enSqlFlags.None)
                oSQLQueryAB.Where.AddSimplePart("8A660", rdBD.Key)
                oSQLQueryAB.Where.AddSimplePart("8A999", strOwner)
                Dim rdABFromDB = oSQLQueryAB.GetFirstRowData(oDataBlock)

                If bWithAB Then
                    If rdABFromDB IsNot Nothing Then
                        ' Values are copied onto the stored row, and a zero becomes DBNull, so a
                        ' count of 0 is stored as empty. The currency is copied only when both
                        ' rows have the field; otherwise it is cleared. rdAB then points at the
                        ' stored row, so the save below updates it instead of inserting a second
                        ' one.
                        rdABFromDB.SetFieldData("8A803", IIf(Of Object)(Not rdAB.ContainsField("8A803") OrElse rdAB.FieldData("8A803").ValueDecimal = 0, DBNull.Value, rdAB.FieldData("8A803").ValueDecimal))
                        rdABFromDB.SetFieldData("8A802", IIf(Of Object)(Not rdAB.ContainsField("8A802") OrElse rdAB.FieldData("8A802").ValueDecimal = 0, DBNull.Value, rdAB.FieldData("8A802").ValueDecimal))
                        If rdAB.ContainsField("8A664") AndAlso rdABFromDB.ContainsField("8A664") Then
                            rdABFromDB.SetFieldData("8A664", IIf(Of Object)(IsEmpty(rdAB.FieldData("8A664").ValueString), DBNull.Value, rdAB.FieldData("8A664").ValueString))
                        Else
                            rdABFromDB.SetFieldData("8A664", DBNull.Value)
                        End If
                        rdAB = rdABFromDB
                    Else
                        ' A new share booking is linked to the booking key and, when it has no
                        ' currency, gets the default bank account currency.
                        rdAB.SetFieldData("8A660", rdBD.Key)
                        If Not rdAB.ContainsField("8A664") OrElse IsEmpty(rdAB.FieldData("8A664").ValueString) Then
                            rdAB.SetFieldData("8A664", Settings.DBProps.BankAccountDefaultCurrency.Value)
                        End If

                    End If

                    ' The date falls back to dDatum only when it is empty, as with the booking.
                    If Not rdAB.ContainsField("8A800") OrElse rdAB.FieldData("8A800").ValueDateNullable Is Nothing Then
                        rdAB.SetFieldData("8A800", dDatum)
                    End If

                    Save(oDataBlock, rdAB, strOwner)
                Else
                    ' With no share values left, a stored share booking is deleted so no empty one
                    ' stays attached to the booking.
                    If rdABFromDB IsNot Nothing Then
                        rdABFromDB.Delete(oDataBlock)
                    End If
                End If
            Else
                ' Only rows with a key exist in the database, so keyless ones are simply left
                ' unsaved.
                If rdAB IsNot Nothing AndAlso IsNotEmpty(rdAB.Key) Then rdAB.Delete(oDataBlock)
                If IsNotEmpty(rdBD.Key) Then rdBD.Delete(oDataBlock)
            End If
        Else
            ' The same deletion applies when the text form of the amount is empty.
            If rdAB IsNot Nothing AndAlso IsNotEmpty(rdAB.Key) Then rdAB.Delete(oDataBlock)
            If IsNotEmpty(rdBD.Key) Then rdBD.Delete(oDataBlock)
        End If

    End Sub

    ''' <summary>
    ''' Chooses insert or update by the key: an empty key gets the next counter value of the row's
    ''' table and the owner, and the row is marked for adding; a row with a key is marked ready and
    ''' updated with its owner unchanged.
    ''' </summary>
    Private Shared Sub Save(oDataBlock As clDataBlock, oRow As clRowData, strOwner As String)
        If IsEmpty(oRow.Key) Then
            oRow.Key = oRow.Table.GetCounterValue(oDataBlock)
            oRow.Owner = strOwner
            oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        Else
            oRow.Status = clRowData.enRowStatus.enReady
        End If
        oRow.Save(oDataBlock)
    End Sub

    Public Shared Function GetValuesDataTable(oVB As clVBA, riMK As clRowIdentifier, oCalcTerm As clCalcTerms, strFields As String, Optional riML As clRowIdentifier = Nothing, Optional strProduct As String = Nothing) As DataTable
        Dim strSQL As String =
            "SELECT {0} " & vbNewLine &
            "FROM AIFM_MK_MeldungsKopf" & vbNewLine &
            "INNER JOIN AIFM_ML_Meldungen ON ML_MeldungsKopfID = MK_ID AND ML_Owner = MK_Owner" & vbNewLine &
            "INNER JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner" & vbNewLine &
            "INNER JOIN AIFM_PN_PlanAufbau ON PN_PlanID = PL_ID AND PN_Owner = PL_Owner" & vbNewLine &
            "INNER JOIN AIFM_PP_PlanPosten ON PP_ID = PN_PlanPostenID AND PP_Owner = PN_PlanPostenOwner" & vbNewLine &
            "INNER JOIN AIFM_MA_MeldungsAufbau ON MA_PostenTyp = PP_Typ AND MA_Typ = PL_MeldungsTyp" & vbNewLine &
            "LEFT JOIN Fonds_BD_Buchungsdaten ON PP_IstKto = BD_BuchungsSchluessel AND PP_Owner = BD_Owner AND BD_BuchungsDatum BETWEEN try_cast(@von AS DATE) AND try_cast(@bis AS DATE)" & vbNewLine &
            "LEFT JOIN Fonds_AB_AnteilsBuchungen ON AB_BuchungsdatenID = BD_ID AND AB_Owner = BD_Owner" & vbNewLine &
            "LEFT JOIN Agentur_MO_Mandator ON MO_ID = PP_MandatorID" & vbNewLine &
            "WHERE MK_ID = @MeldungsKopfID " & vbNewLine &
                If(riML IsNot Nothing, " AND ML_ID = @MeldungsID" & vbNewLine, "") &
            "ORDER BY PP_Owner, MA_Typ, PP_Sort"

        ' strFields becomes the SELECT list through String.Format, so it must not contain braces;
        ' when strProduct is Nothing, "Dummy" is passed to GetSqlParams.
        Return oVB.GetDataTableFromQuery(String.Format(strSQL, strFields), clReporting.GetSqlParams(oCalcTerm, riMK, If(strProduct, "Dummy"), riML))
    End Function


    ''' <summary>
    ''' Fills the current period's input values from the bookings of the month before the period
    ''' start, then copies share bookings from that month. Ja copies everything, Auswahl restricts
    ''' to the chosen forms and owners, and Nur leere Werte skips rows whose booking already has an
    ''' amount; the last two GoTo Weiter, so all three share the Button1 body.
    ''' </summary>
    Public Shared Sub FetchValuesFromPreviousPeriod(oCalcTerm As clCalcTerms, dtBD As DataTable, DataBlock As clDataBlock, Optional oForm As clFormWrapper = Nothing, Optional oProgress As clProgressCallback = Nothing)
        ' The buttons map to Button1 (Ja), Button2 (Auswahl) and Button3 (Nur leere Werte). Abbruch or
        ' closing the dialog ends in Case Else.
        Dim nResult As Integer = ShowInfo(oForm, _T("Werte aus der Vorperiode kopieren"), _T("Sollen die Werte aus der Vorperiode kopiert werden?"), , , {_T("Ja"), _T("Auswahl"), _T("Nur leere Werte"), _T("Abbruch")}, TaskDialogIcon.Information)
        Dim bOnlyEmptyValues As Boolean = False
        Dim rdPPFilters As clRowData() = Nothing
        Select Case nResult
            Case mdTools.enButtons.Button2                'Auswahl
                rdPPFilters = clReporting.GetMultiValueBoxForReports(DataBlock, DataBlock.GetRow(xtbl.MK.Table))
                ' A selection that is Nothing or empty ends the method without touching any value.
                If rdPPFilters Is Nothing OrElse rdPPFilters.Length = 0 Then Exit Sub
                GoTo Weiter
            Case mdTools.enButtons.Button3                'Nur leere Werte
                bOnlyEmptyValues = True
                GoTo Weiter
            Case mdTools.enButtons.Button1
Weiter:
                If oProgress Is Nothing Then oProgress = New clProgressCallback(1)
                oProgress.ProgressMax = dtBD.Rows.Count
                oProgress.ShowDialog(oForm)

                For Each gef As DataRow In dtBD.Rows
                    Dim rdPP As New clRowData(xtbl.PP.Table.TableID, gef)
                    Try
                        ' The booking is read by BD_ID and BD_Owner under table ID "60"; rows
                        ' without a booking are skipped after the progress step, so the count
                        ' stays in step.
                        Dim rdBD As clRowData = DataBlock.QueryRow(New clRowIdentifier(MakeText(gef("BD_ID")), MakeText(gef("BD_Owner")), "60"))
                        oProgress.Increment(1, $"{rdPP.Owner} | {rdPP.FieldData("P1800").ValueString}")

                        If rdBD Is Nothing Then Continue For

                        If bOnlyEmptyValues AndAlso rdBD.FieldData("60004").ValueDecimalNullable IsNot Nothing Then Continue For
                        ' Flow positions are never copied: a Position holding any of these
                        ' markers, as matched by ContainsAnyOfCI, is skipped.
                        If gef.Table.Columns.Contains("Position") AndAlso MakeText(gef("Position")).ContainsAnyOfCI({"MITTELZUFLUESSE", "MITTELABFLUESSE", "ERTRAGSAUSSCHUETTUNG", "BRUTTOABSATZ", "ERLOESE_VERMPOS"}) Then Continue For
                        ' With a Formular column, a row passes when a selected row has the same
                        ' form in Q0501 and the same owner in Q0500; without that column only the
                        ' owner is compared. With no selection nothing is filtered.
                        If gef.Table.Columns.Contains("Formular") Then
                            If rdPPFilters IsNot Nothing AndAlso Not rdPPFilters.Any(Function(rdML As clRowData) rdML.FieldData("Q0501").ValueString = MakeText(gef("Formular")) AndAlso rdML.FieldData("Q0500").ValueString = MakeText(gef("BD_Owner"))) Then Continue For
                        ElseIf gef.Table.Columns.Contains("BD_Owner") AndAlso rdPPFilters IsNot Nothing AndAlso Not rdPPFilters.Any(Function(rdML As clRowData) rdML.FieldData("Q0500").ValueString = MakeText(gef("BD_Owner"))) Then
                            Continue For
                        End If


                        ' Sums the bookings of the key and owner from one month before the period
                        ' start up to the day before it, written as yyyyMMdd. A period starting on
                        ' the 1st of a month takes the whole previous month, and a start on the
                        ' 15th takes the 15th of the prior month through the 14th. No booking
                        ' gives NULL and leaves the row unchanged.
                        Dim nMonthlyValue As Decimal? = MakeDecimalNullable(DataBlock.GetDataEngine.GetValueFromQuery("SELECT SUM(BD_BuchungsSumme)" & vbNewLine &
                                                                                                  "FROM Fonds_BD_Buchungsdaten" & vbNewLine &
                                                                                                  "WHERE BD_BuchungsSchluessel = @DataKey" & vbNewLine &
                                                                                                  "	AND BD_BuchungsDatum BETWEEN @PeriodeStart AND @PeriodeEnde" & vbNewLine &
                                                                                                  "	AND BD_Owner = @Owner",
                                                                                                  False,
                                                                                                  {mdGlobals.DBLayer.NewParameter("DataKey", rdPP.FieldData("P1802").ValueInteger),
                                                        mdGlobals.DBLayer.NewParameter("PeriodeStart", oCalcTerm.FirstDate.AddMonths(-1).ToString("yyyyMMdd")),
                                                        mdGlobals.DBLayer.NewParameter("PeriodeEnde", oCalcTerm.FirstDate.AddDays(-1).ToString("yyyyMMdd")),
                                                        mdGlobals.DBLayer.NewParameter("Owner", rdPP.FieldData("P1999").ValueString)},
                                                                                                      True))

                        If nMonthlyValue IsNot Nothing Then
                            gef("WertEingabe") = nMonthlyValue

                            ' A positive Kurs is reused; otherwise Kurs becomes 1, so a sum of 500
                            ' gives WertMeldung 500.
                            If MakeDecimal(gef("Kurs")) > 0 Then
                                gef("WertMeldung") = nMonthlyValue * MakeDecimal(gef("Kurs"))
                            Else
                                gef("Kurs") = 1
                                gef("WertMeldung") = nMonthlyValue * 1
                            End If

                            ' The foreign currency is taken from one booking in the same window
                            ' and written into the column that the field map names for 60364.
                            If gef.Table.Columns.Contains("BD_FWCurrency") Then
                                gef(DataBlock.FieldMap("60364").RealFieldName) = MakeText(DataBlock.GetDataEngine.GetValueFromQuery("SELECT TOP 1 BD_FWCurrency" & vbNewLine &
                                                                                                                                    "FROM Fonds_BD_Buchungsdaten" & vbNewLine &
                                                                                                                                    "WHERE BD_BuchungsSchluessel = @DataKey" & vbNewLine &
                                                                                                                                    "	AND BD_BuchungsDatum BETWEEN @PeriodeStart AND @PeriodeEnde" & vbNewLine &
                                                                                                                                    "	AND BD_Owner = @Owner",
                                                                                                                                    False,
                                                                                                                                    {mdGlobals.DBLayer.NewParameter("DataKey", rdPP.FieldData("P1802").ValueInteger),
                                                        mdGlobals.DBLayer.NewParameter("PeriodeStart", oCalcTerm.FirstDate.AddMonths(-1).ToString("yyyyMMdd")),
                                                        mdGlobals.DBLayer.NewParameter("PeriodeEnde", oCalcTerm.FirstDate.AddDays(-1).ToString("yyyyMMdd")),
                                                        mdGlobals.DBLayer.NewParameter("Owner", rdPP.FieldData("P1999").ValueString)},
                                                                                                                                    True))
                            End If

                        End If
                    Catch ex As Exception
                        ' Errors are reported per row, and the loop goes on with the next one.
                        ShowError(ex, _TF("Die Verarbeitung wurde abgebrochen bei Datensatz {0}", rdPP.Identifier.ToString), True)
                    End Try

                    If oProgress.UserTerminated Then
                        Exit For
                    End If
                Next

                ' A second pass over all rows, without the selection and empty-value filters of
                ' the first pass, copies each previous-month share booking for the key, for every
                ' owner, to the current period's "Meldung" booking.
                For Each row As DataRow In dtBD.Rows
                    Dim rdPP As New clRowData("P1", row)
                    Dim dtAB As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery("SELECT BD_BuchungsDatum, AB_Currency, AB_Anzahl, AB_Preis, AB_Owner" & vbNewLine &
                                                                                            "FROM Fonds_BD_Buchungsdaten" & vbNewLine &
                                                                                            "INNER JOIN Fonds_AB_AnteilsBuchungen ON AB_BuchungsdatenID = BD_ID AND AB_Owner = BD_Owner" & vbNewLine &
                                                                                            "WHERE BD_BuchungsDatum BETWEEN @PeriodeStart AND @PeriodeEnde" & vbNewLine &
                                                                                            "AND BD_BuchungsSchluessel = @DataKey",
                                                                                          False,
                                                                                          {mdGlobals.DBLayer.NewParameter("DataKey", rdPP.FieldData("P1802").ValueString),
                                                            mdGlobals.DBLayer.NewParameter("PeriodeStart", oCalcTerm.FirstDate.AddMonths(-1).ToString("yyyyMMdd")),
                                                            mdGlobals.DBLayer.NewParameter("PeriodeEnde", oCalcTerm.FirstDate.AddDays(-1).ToString("yyyyMMdd"))})
                    For Each gef As DataRow In dtAB.Rows
                        ' Finds the booking of the same key and owner in the current period whose
                        ' text starts with "Meldung"; the copied share booking is attached to it.
                        Dim previousKey As String = MakeText(DataBlock.GetDataEngine.GetValueFromQuery("SELECT BD_ID" & vbNewLine &
                                                                                            "FROM Fonds_BD_Buchungsdaten" & vbNewLine &
                                                                                            "WHERE BD_BuchungsDatum BETWEEN @PeriodeStart AND @PeriodeEnde" & vbNewLine &
                                                                                            "AND BD_BuchungsSchluessel = @DataKey" & vbNewLine &
                                                                                            "AND BD_Owner = @Owner" & vbNewLine &
                                                                                            "AND BD_BuchungsText LIKE 'Meldung%'",
                                                                                            False,
                                                                                            {mdGlobals.DBLayer.NewParameter("DataKey", rdPP.FieldData("P1802").ValueInteger),
                                                                mdGlobals.DBLayer.NewParameter("PeriodeStart", oCalcTerm.FirstDate.ToString("yyyyMMdd")),
                                                                mdGlobals.DBLayer.NewParameter("PeriodeEnde", oCalcTerm.LastDate.ToString("yyyyMMdd")),
                                                                mdGlobals.DBLayer.NewParameter("Owner", MakeText(gef("AB_Owner")))}, True))
                        ' A copy is made only when that booking has no share booking yet, so
                        ' running the method again adds no duplicates.
                        If MakeInt(DataBlock.GetDataEngine.GetValueFromQuery("SELECT COUNT(*)" & vbNewLine &
                                                                             "FROM Fonds_AB_AnteilsBuchungen" & vbNewLine &
                                                                             "WHERE AB_BuchungsdatenID = @NewKey",
                                                                             False,
                                                                             {mdGlobals.DBLayer.NewParameter("NewKey", previousKey)}, True)) <= 0 Then
                            ' The copy takes currency, count and price from the previous month and
                            ' the period's last date as text; the key comes from the counter and
                            ' the owner from the source share booking.
                            Dim oNewAB As New clRowData(New clRowIdentifier(xtbl.AB.Table.GetCounterValue(DataBlock), gef("AB_Owner"), xtbl.AB.Table.TableID))
                            oNewAB.Status = clRowData.enRowStatus.enPreparedForAdding
                            oNewAB.SetFieldData("8A660", previousKey)       'muss die ID der letzten Meldung sein
                            oNewAB.SetFieldData("8A664", gef("AB_Currency"))
                            oNewAB.SetFieldData("8A800", oCalcTerm.LastDate.ToString)
                            oNewAB.SetFieldData("8A802", gef("AB_Anzahl"))
                            oNewAB.SetFieldData("8A803", gef("AB_Preis"))
                            oNewAB.Save(DataBlock)

                            If oProgress.UserTerminated Then
                                Exit For
                            End If
                        End If

                    Next
                    If oProgress.UserTerminated Then
                        Exit For
                    End If
                Next

                ' The progress is disposed here, even when the caller passed it in.
                oProgress.Done(True)
                oProgress.Dispose()
            ' Abbruch or a closed dialog only finishes and disposes a passed-in progress, then
            ' ends.
            Case Else
                If oProgress IsNot Nothing Then
                    oProgress.Done(True)
                    oProgress.Dispose()
                End If
                Exit Sub
        End Select
    End Sub
End Class
