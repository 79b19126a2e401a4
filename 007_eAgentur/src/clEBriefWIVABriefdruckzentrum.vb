' Sends spooled PDF letters to a REST print-and-mail service and manages the prepaid account held
' there. A send starts with InternalBeginAdd, which resets costs, errors and the batch ID. Spool
' entries are then sorted into per-region dictionaries. InternalCommit posts each region as
' multipart uploads split at a 10 MB size threshold, and UploadBatch writes a status for each file
' back to its spool entry; InternalRollBack discards the entries instead. Every HTTP call goes
' through DoRequest, which authenticates with the stored account and parses the reply as XML.
Imports eAgentur.Meldewesen
Imports System.Collections.Specialized

Public Class clEBriefWIVABriefdruckzentrum
    Inherits clEBriefBase

    ''' <summary>
    ''' Collects error texts across all uploads of one send and is cleared only in InternalBeginAdd.
    ''' Once any upload adds an entry, every later UploadBatch in the same send also returns False.
    ''' </summary>
    Public errors As New List(Of String)

    ''' <summary>
    ''' Cost fields are read from the most recent upload reply as cent amounts; each reply that
    ''' contains a Grundpreis node overwrites them rather than adding to them.
    ''' </summary>
    Public baseCostsNetto, baseCostsVAT As Decimal
    Public jobCosts, jobCostsVAT As Decimal
    Public postageCosts, postageCostsMWst As Decimal

    ''' <summary>
    ''' Stamped onto every spool entry's BatchID and into the order name sent to the service.
    ''' </summary>
    Public batchJobID As String
    Private progressReport As IProgressReport

    Const DefaultBaseUrl As String = "https://www.briefdruckzentrum.de/rest/bdz/"

    ''' <summary>
    ''' REST-Adresse des Dienstes; ServiceUrl in den Zusatzeinstellungen ersetzt die Vorgabe.
    ''' </summary>
    Private Shared ReadOnly Property BaseUrl As String
        Get
            Return GetAdditionalSetting("ServiceUrl", DefaultBaseUrl)
        End Get
    End Property
    ''' <summary>
    ''' Index 0 is Nothing so that regions 1 to 3 can be used directly as indexes; InternalCleanup
    ''' skips the Nothing slot. The shown code fills only regions 1 and 2.
    ''' </summary>
    Dim addedPdfsByRegion As Dictionary(Of String, clSpool)() = {Nothing, New Dictionary(Of String, clSpool), New Dictionary(Of String, clSpool), New Dictionary(Of String, clSpool)}

    Default Public Overrides ReadOnly Property Supports(feature As clEBriefBase.Feature) As Boolean
        Get
            ' Balance query, top-up and status list are handled by this class. Cancelling is
            ' refused explicitly, and every other feature falls back to the base class answer.
            Select Case feature
                Case clEBriefBase.Feature.BalanceCheck,
                     clEBriefBase.Feature.BalanceRecharging,
                     clEBriefBase.Feature.OrderStatus

                    Return True

                Case clEBriefBase.Feature.OrderCancel
                    Return False

                Case Else
                    Return MyBase.Supports(feature)
            End Select
        End Get
    End Property


    Friend Overrides Function GetAccountConfigDialog() As System.Windows.Forms.Form
        Return New frmEBriefSimpleUserPasswordAccountConfiguration
    End Function

    Public Overrides Sub InternalBeginAdd(strMassActionRunID As String)

        InternalCleanup()

        baseCostsNetto = 0
        baseCostsVAT = 0
        jobCosts = 0
        jobCostsVAT = 0
        postageCosts = 0
        postageCostsMWst = 0

        errors.Clear()

        ' Joins the run ID, a space and a new GUID, so two sends with the same run ID still get
        ' distinct batch IDs.
        batchJobID = strMassActionRunID & " " & Guid.NewGuid.ToString

    End Sub


    ''' <summary>
    ''' Replaces the ID built in InternalBeginAdd, so it must be called before commit to take effect
    ''' on the uploaded order.
    ''' </summary>
    Public Overrides Sub SetArchiveId(documentID As String)
        ' Ich setze hier die Dokumenten-ID erneut als Job-/Batch-ID, egal!
        batchJobID = documentID
    End Sub

    Public Overrides Function GetProviderJobId() As String
        Return batchJobID
    End Function


    Friend Overrides Sub AddPdfBatch(spooledFiles As List(Of clSpool), progressReportTarget As IProgressReport)

        ' The progress target is kept only while the entries are being added and is reset to
        ' Nothing afterwards.
        Me.progressReport = progressReportTarget

        For Each oSpools As clSpool In spooledFiles
            AddPdf(oSpools)
        Next

        Me.progressReport = Nothing

    End Sub


    Protected Overridable ReadOnly Property MaximumDocumentsPerBatch As Integer
        Get
            Return (Integer.MaxValue)
        End Get
    End Property

    Public Overrides Sub InternalAddPdfFromSpoolEntry(spoolerEntry As clSpool)

        ' Defaults to region 1; only a Zielland parameter other than DE or D moves the entry to
        ' region 2. For example, Zielland=AT gives region 2.
        Dim region As Integer = 1

        ParseAdditionalPrintDataFromSpoolEntry(spoolerEntry,
                Sub(additionalParams)
                    If additionalParams(0) = "Zielland" Then

                        Select Case additionalParams(1)
                            Case "DE", "D"

                            Case Else
                                region = 2

                        End Select

                    End If
                End Sub)

        ' Keyed by QuellobjektID, so adding a second entry with the same source object ID throws
        ' ArgumentException from Dictionary.Add.
        addedPdfsByRegion(region).Add(spoolerEntry.QuellobjektID, spoolerEntry)

    End Sub

    ''' <summary>
    ''' Turns each form field into a text part of a multipart body. A Nothing collection yields an
    ''' empty MIME object to which files can still be added.
    ''' </summary>
    Private Function PrepareMimeData(values As NameValueCollection) As clMimeData

        Dim oMime As New clMimeData

        If values IsNot Nothing Then
            Dim key As String
            For Each key In values.Keys
                oMime.AddPart(key, values(key))
            Next key
        End If

        Return (oMime)
    End Function

    Function DoRequest(uri As String, method As String, values As NameValueCollection, progress As IProgressReport) As Xml.XmlDocument

        Dim oMime As clMimeData = PrepareMimeData(values)

        Return DoRequest(uri, method, oMime, progress)
    End Function

    Function DoGETRequest(uri As String) As Xml.XmlDocument

        ' Passing a Nothing MIME object skips writing a request body, which a GET must not have.
        Return DoRequest(uri, "GET", CType(Nothing, clMimeData), Nothing)
    End Function

    Function DoRequest(uri As String, method As String, oMime As clMimeData, progress As IProgressReport) As Xml.XmlDocument

        Dim strUsername As String = Settings.DBProps.EBriefProviderAccount
        Dim strPassword As String = Settings.DBProps.EBriefProviderPassword

        Dim webReq As System.Net.HttpWebRequest
        webReq = CType(System.Net.WebRequest.Create(uri), System.Net.HttpWebRequest)
        ' Sends the Basic credentials with the first request instead of waiting for a 401
        ' challenge.
        webReq.PreAuthenticate = True
        webReq.UseDefaultCredentials = False
        webReq.Credentials = New System.Net.NetworkCredential(strUsername, strPassword)
        webReq.UserAgent = SoftwareName
        ' The timeout is in milliseconds, so 1000000 allows about 16.7 minutes for large uploads.
        webReq.Timeout = 1000000
        webReq.Method = method
        ' Uses HTTP 1.0 without keep-alive. Expect100Continue is a process-wide
        ' ServicePointManager setting, so it also affects every other request made by the
        ' application.
        webReq.ProtocolVersion = System.Net.HttpVersion.Version10
        webReq.KeepAlive = False
        System.Net.ServicePointManager.Expect100Continue = False

        If progress IsNot Nothing Then progress.ReportProgress(0, 100, Nothing)

        If oMime IsNot Nothing Then
            Dim data() As Byte = oMime.GetMimeData
            webReq.ContentType = oMime.GetContentType()

            Dim oWriteStream As IO.Stream = webReq.GetRequestStream()

            ' Writes the body in 4096-byte chunks and reports progress after each one. For 10000
            ' bytes the writes are 4096, 4096 and 1808. An empty body leaves bufferSize at 0, so
            ' the loop is skipped.
            Dim pos As Integer = 0
            Dim bufferSize As Integer = Min(4096, data.Length)

            While pos < data.Length
                oWriteStream.Write(data, pos, bufferSize)
                pos += bufferSize
                bufferSize = Min(bufferSize, data.Length - pos)

                If progress IsNot Nothing Then
                    progress.ReportProgress(pos, data.Length, Nothing)
                End If

                ' Keeps the UI pumping messages during long uploads.
                Application.DoEvents()
            End While

            oWriteStream.Close()

        End If

        ' Only the response phase is guarded. An exception while writing the body propagates to
        ' the caller, whereas any failure here, including HTTP error status or malformed XML, is
        ' shown to the user and turns into a Nothing result.
        Try
            Dim oResponse As System.Net.HttpWebResponse = CType(webReq.GetResponse(), System.Net.HttpWebResponse)
            Dim oResponseStream As IO.Stream = oResponse.GetResponseStream()

            Dim oXml As New Xml.XmlDocument
            oXml.Load(oResponseStream)

            Return oXml

        Catch ex As Exception 'Rückgabe der eBrief-Webseite.
            ShowError(ex, Nothing, True)
        End Try

        Return Nothing

    End Function

    Public Overrides Sub InternalCommit()

        ' The total across all regions sizes the outer progress scale, and each region then
        ' reports through this shared reporter.
        Dim DocumentCount As Integer = 0
        For Region = 1 To 3
            DocumentCount += addedPdfsByRegion(Region).Count
        Next

        Dim progressReporter As New SubProgressImpl(progressReport, DocumentCount)

        For Region As Integer = 1 To 3
            SubmitDocumentsForRegion(Region.ToString, addedPdfsByRegion(Region), progressReporter)
        Next

    End Sub

    Public Overrides Sub InternalRollBack()
        For region = 1 To 3
            addedPdfsByRegion(region).Clear()
        Next
    End Sub

    Public Sub SubmitDocumentsForRegion(Region As String, items As Dictionary(Of String, clSpool), progress As IProgressReport)

        ' Regions without entries send no request at all.
        If items.Count = 0 Then Exit Sub

        Dim req As New NameValueCollection
        ' Sends code 2 for color or duplex and 1 otherwise; paper and envelope are always code 0,
        ' and the Test flag is false, so these are live orders.
        req.Add("Druckart", IIf(colorMode, "2", "1"))
        req.Add("Region", Region)
        req.Add("Druckmodus", IIf(duplex, "2", "1"))
        req.Add("Papier", "0")
        req.Add("Kuvert", "0")
        ' The date and time are formatted in the current culture.
        req.Add("Name", "Auftrag " & batchJobID & " vom " & DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToShortTimeString())

        Dim testBatch As String = "false"
        req.Add("Test", testBatch)
        Dim sub_progress As New SubProgressImpl(progress, items.Count)

        Dim listBatch As New Dictionary(Of String, clSpool)

        Dim batchSum As Integer = 0
        Dim oMime As clMimeData = PrepareMimeData(req)
        For Each kvPair As KeyValuePair(Of String, clSpool) In items

            Dim oSpool As clSpool = kvPair.Value
            ' The file is added to the current upload before the size check. The upload that
            ' crosses the 10 MB threshold therefore includes the file that crossed it, and a fresh
            ' MIME body with the same form fields is then started.
            Dim docSize As Integer = MakeInt(clArchiveStorage.GetFileSize(oSpool.DocumentPath))

            listBatch.Add(kvPair.Key, kvPair.Value)

            ' The uploaded file name is the URL-encoded source object ID plus .pdf. UploadBatch
            ' relies on the reply's file names mapping back to these dictionary keys.
            oMime.AddFile(UrlEncode(oSpool.QuellobjektID) & ".pdf", "application/pdf", clArchiveStorage.ReadAllBytes(oSpool.DocumentPath))
            If batchSum + docSize > (10 * 1024 * 1024) Then
                UploadBatch(oMime, listBatch, Region, progress)
                oMime = PrepareMimeData(req)
                listBatch.Clear()
            End If

            batchSum += docSize

        Next

        ' Only the result of the final upload is checked here. When it is True, every entry of the
        ' region, including those sent in earlier uploads, is set to 900 - Abgeschlossen.
        If UploadBatch(oMime, listBatch, Region, progress) = True Then
            For Each oSpool As clSpool In items.Values
                oSpool.JobStatus = "900 - Abgeschlossen"
                oSpool.Save()

            Next
        End If
        InternalCleanup()
        Return

    End Sub

    ''' <summary>
    ''' Posts one multipart body and applies the XML reply. Files listed as printable get 200 - OK,
    ''' and files listed as faulty get a 500 status plus an entry in errors. Returns True only when
    ''' a reply arrived and errors is still empty.
    ''' </summary>
    Private Function UploadBatch(oMime As clMimeData, currentBatch As Dictionary(Of String, clSpool), Region As String, progress As IProgressReport) As Boolean

        Dim oXml As Xml.XmlDocument = DoRequest(BaseUrl & "auftrag", "POST", oMime, progress)

        If oXml IsNot Nothing Then ' ? Objekt Oxml vorhanden? dann werden alle erfolgreichen Transaktionen abgespeichert.

            For Each oItem As Xml.XmlNode In oXml.SelectNodes("/Auftrag/Files/DruckbareDaten/Datei")
                Dim fn As New clFileName(oItem.SelectSingleNode("Name").InnerText)
                Dim strJobID As String = fn.FileName
                ' The reply's file name, passed through clFileName, must equal a key of
                ' currentBatch; otherwise the indexer throws KeyNotFoundException.
                Dim oQObj As clSpool = currentBatch(strJobID)
                oQObj.JobStatus = "200 - OK"
                oQObj.BatchID = batchJobID
                oQObj.JobID = strJobID
                oQObj.Save()
            Next oItem


            For Each oItem As Xml.XmlNode In oXml.SelectNodes("/Auftrag/Files/FehlerhafteDaten/Datei")
                Dim fn As New clFileName(oItem.SelectSingleNode("Name").InnerText)
                Dim strJobID As String = fn.FileName
                Dim oQobj As clSpool = currentBatch(strJobID)
                oQobj.JobStatus = "500 - Fehler: : " & oItem.SelectSingleNode("Error").InnerText
                oQobj.BatchID = batchJobID
                oQobj.JobID = strJobID
                oQobj.Save()
                errors.Add(_TF("Datei {0} {1}", oQobj.Key, oItem.SelectSingleNode("Error").InnerText))
            Next oItem


            ' Cost nodes are read only when Grundpreis is present, and each Decimal.Parse throws
            ' if a listed node is missing or not numeric.
            If oXml.SelectSingleNode("/Auftrag/Grundpreis") IsNot Nothing Then
                baseCostsNetto = Decimal.Parse(oXml.SelectSingleNode("/Auftrag/Grundpreis/Betrag").InnerText)
                baseCostsVAT = Decimal.Parse(oXml.SelectSingleNode("/Auftrag/Grundpreis/Betrag_MwSt").InnerText)
                jobCosts = Decimal.Parse(oXml.SelectSingleNode("/Auftrag/Auftragskosten/Betrag").InnerText)
                jobCostsVAT = Decimal.Parse(oXml.SelectSingleNode("/Auftrag/Auftragskosten/Betrag_MwSt").InnerText)
                postageCosts = Decimal.Parse(oXml.SelectSingleNode("/Auftrag/Auftragskosten/Porto").InnerText)
                postageCostsMWst = Decimal.Parse(oXml.SelectSingleNode("/Auftrag/Auftragskosten/Porto_MwSt").InnerText)
            End If


            For Each oItem As Xml.XmlNode In oXml.SelectNodes("/Auftrag/Error/Error")
                If oItem.InnerText.StartsWith("900:") = False Then ' Fehler 900 tritt auf bei unbegrenzter Kontoüberziehung
                    errors.Add(oItem.InnerText)
                End If
            Next oItem

            ' The six amounts are summed as cents and divided by 100. For example, 100 + 19 + 50 +
            ' 9 + 85 + 0 gives 263 cents, shown as 2.63 EUR.
            Dim strLastError As String = _TF("Der Auftrag kostet {0} EUR", (baseCostsNetto + baseCostsVAT + jobCosts + jobCostsVAT + postageCosts + postageCostsMWst) / 100)
            Trace(strLastError, "", "")

            ' == Soweit die Fehlerbehandlung gewünscht ist ... 
            If errors.Count > 0 Then

                ' Alle Fehler anzeigen
                Dim strLastMsg As String = _T("Es sind Fehler aufgetreten", Nothing) & vbCrLf & vbCrLf & String.Join(vbCrLf, errors.ToArray)
                If errors.Find(Function(i) i.StartsWith("20")) Is Nothing Then ' only display the cost message if no error about the download folder has been detected
                    strLastMsg &= vbCrLf & strLastError
                End If
                ShowError(strLastMsg)
                Return (False)
            End If
            Return (True)
        End If

        Return (False)
    End Function

    ''' <summary>
    ''' Empties all region dictionaries but leaves costs, errors and the batch ID untouched.
    ''' </summary>
    Public Overrides Sub InternalCleanup()

        Array.ForEach(
            Me.addedPdfsByRegion,
            Sub(x)
                If x IsNot Nothing Then
                    x.Clear()
                End If
            End Sub)

    End Sub

    ''' <summary>
    ''' Maps the display names of the two balances to the XML tag names used by the balance
    ''' endpoint.
    ''' </summary>
    Public Overrides Function BalanceAccounts() As Dictionary(Of String, String)

        Return New Dictionary(Of String, String) From {{"Inlandsporto", "Konto1"}, {"Auslandsporto", "Konto2"}}

    End Function

    Private Shared centsPerEuro As Decimal = 100D
    Public Sub GetBalances(ByRef Inlandsporto As Decimal, ByRef Auslandsporto As Decimal)

        Dim uri As String = BaseUrl & "kontostand"

        Dim oXml As Xml.XmlDocument = DoGETRequest(uri)

        If oXml IsNot Nothing Then

            ' Balances arrive in cents. The domestic balance adds its VAT part, so 12345 and 2345
            ' give 123.45 + 23.45 = 146.90 EUR, while the foreign balance is taken without VAT.
            Inlandsporto = Decimal.Parse(oXml.GetElementsByTagName("Konto1")(0).InnerText) / centsPerEuro
            Inlandsporto = Inlandsporto + Decimal.Parse(oXml.GetElementsByTagName("Konto1_Mwst")(0).InnerText) / centsPerEuro
            Auslandsporto = Decimal.Parse(oXml.GetElementsByTagName("Konto2")(0).InnerText) / centsPerEuro

        End If

    End Sub

    Public Overrides Function GetBalance(accountName As String) As Decimal
        Dim uri As String = BaseUrl & "kontostand"

        Dim oXml As Xml.XmlDocument = DoGETRequest(uri)

        ' No Nothing check here: a failed request or an unknown tag name ends in
        ' NullReferenceException.
        Return Decimal.Parse(oXml.GetElementsByTagName(accountName)(0).InnerText) / centsPerEuro
    End Function

    Public Overrides Function BalanceAdd(accountName As String, euro As Decimal, verwendungszweck As String) As String
        Dim uri As String = BaseUrl & "kontoeinzahlung"

        ' Any account name other than Auslandsporto or Konto2 is topped up on Konto1, and the
        ' other account is always sent as 0.
        If accountName <> "Auslandsporto" AndAlso
        accountName <> "Konto2" Then

            ' Euros are converted to cents by multiplying by 100 and formatted with
            ' Decimal.ToString, so the input's scale and the current culture decide the text. For
            ' example, 25.50 becomes 2550.00.
            uri &= "?Konto1=" & (euro * centsPerEuro).ToString() & "&Konto2=0"

        Else

            uri &= "?Konto2=" & (euro * centsPerEuro).ToString() & "&Konto1=0"

        End If

        ' A Nothing purpose text throws NullReferenceException here, and longer texts are cut to
        ' 30 characters before URL encoding.
        If verwendungszweck.Length > 30 Then verwendungszweck = verwendungszweck.Left(30)
        uri &= "&Referenz=" & UrlEncode(verwendungszweck)

        Dim oXml As Xml.XmlDocument = DoGETRequest(uri)

        If oXml Is Nothing Then Return (Nothing)

        Dim strResult As String = getErrors(oXml)
        ' Any notes from the reply come first, followed by the payment instructions built from the
        ' bank nodes.
        If strResult.Length > 0 Then strResult &= vbCrLf

        Dim Betrag As Decimal = Decimal.Parse(oXml.GetElementsByTagName("Zahlbetrag")(0).InnerText) / centsPerEuro

        strResult &= "Bitte überweisen Sie den Betrag von " & euro.ToString("0.00") & " EUR auf folgendes Konto:" & vbCrLf &
               "Bank: " & oXml.GetElementsByTagName("Bank")(0).InnerText & vbCrLf &
               "Kontonummer: " & oXml.GetElementsByTagName("Kontonummer")(0).InnerText & vbCrLf &
               "BLZ: " & oXml.GetElementsByTagName("Bankleitzahl")(0).InnerText & vbCrLf &
               "Betrag: " & euro.ToString("0.00") & " EUR" & vbCrLf &
               "Verwendungszweck: " & oXml.GetElementsByTagName("Bankleitzahl")(0).InnerText & vbCrLf &
               "IBAN: " & oXml.GetElementsByTagName("IBAN")(0).InnerText & vbCrLf &
               "SWIFT: " & oXml.GetElementsByTagName("Swift")(0).InnerText

        Return (strResult)

    End Function

    Public Overrides Sub RefreshOrderList(oDataBlock As clDataBlock, dt As DataTable, type As OrderType, forceRemoteUpdate As Boolean)
        ' Adds four columns to the given table each time, so passing a table that already has them
        ' throws DuplicateNameException.
        dt.Columns.Add("Job-ID")
        dt.Columns.Add("Dokument-ID")
        dt.Columns.Add("Name")
        dt.Columns.Add("Status")

        Select Case type
            Case OrderType.Active

                For Each oSpool In clEBriefSpooler.GetSpoolerEntries(oDataBlock,
                          {"C5000"},
                          GetType(clEBriefSpooler).Name,
                          Sub(osql)
                              ' Lists entries whose C5804 value is neither 600 - Gelöscht nor 601
                              ' - Lokal gelöscht, so ClearJobList removes entries from this list.
                              osql.AddSimpleWhereClause("C5804", "600 - Gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                              osql.AddSimpleWhereClause("C5804", "601 - Lokal gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                          End Sub, False)

                    dt.Rows.Add(New Object() {oSpool.BatchID, oSpool.JobID, oSpool.QuellobjektID, oSpool.JobStatus})

                Next

            Case OrderType.WithError
                Dim row As DataRow = dt.NewRow()
                row(0) = "1"
                row(1) = "1"
                row(2) = "dummy"
                row(3) = "fehlär"
                dt.Rows.Add(row)

        End Select

    End Sub

    Public Overrides Sub ShowExtendedSettingsDialog()
        Dim Window As New frmEBriefWIVABriefdruckzentrumStatusDialog
        Window.ShowDialog()
    End Sub

    ''' <summary>
    ''' Reads Error/Error under the root element. Returns an empty string when there are none;
    ''' otherwise it returns a Hinweise header followed by one line per error, each ending in a line
    ''' break.
    ''' </summary>
    Private Function getErrors(Xml As Xml.XmlDocument) As String

        Dim strErrors As String = ""
        For Each oError As System.Xml.XmlNode In Xml.SelectNodes("*/Error/Error")
            If strErrors.Length = 0 Then
                strErrors = "Hinweise: " & vbCrLf
            End If
            strErrors &= oError.InnerText & vbCrLf
        Next oError
        Return (strErrors)

    End Function

    Public Sub ClearJobList()

        Using oDataBlock As clDataBlock = clDataEngine.GetNewDataBlock("clEBriefElreMex.RefreshOrderList")

            ' Marks every entry not already at 601 - Lokal gelöscht with that status. This only
            ' changes the local spool table; nothing is sent to the service.
            For Each oSpool In clEBriefSpooler.GetSpoolerEntries(oDataBlock, {"C5000"}, GetType(clEBriefSpooler).Name,
                                                                 Sub(osql)
                                                                     osql.AddSimpleWhereClause("C5804", "601 - Lokal gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                 End Sub, False)

                oSpool.JobStatus = "601 - Lokal gelöscht"
                oSpool.Save()

            Next

        End Using

    End Sub

End Class
