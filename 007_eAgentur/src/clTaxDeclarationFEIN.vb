' Builds ELSTER FEIN declaration XML files from stored report data, and imports FEIN format
' descriptions (SpreadsheetML workbooks) as reporting-structure rows. For export, ReportingFEIN
' creates an instance, and the constructor wraps the transmitter, the report header and one
' clFEINFile per report row. GetFiles then builds one ELSTER document per file and validates it,
' and ReportingFEIN numbers, names and hands on each accepted file. The payload of each document
' comes from clFEINFile.DataHeader, which runs through ReportItems, Values and ComputeValue, and
' then AddValueToHeader nests every value by its clFEINReportingStructure paths. For import,
' ProcessFormatDescription runs GetTables, FillRows, FillPath, FixPaths, CreateReportingType,
' CheckForOldDescription and the bulk save, in that order, all through one shared
' clRowObjectsBulk. The shared dictionaries dictValueCache and CacheReportingStructure outlive
' single instances, and nothing in this file resets CacheReportingStructure.
Imports eAgentur.Fields
Imports eAgentur.xtbl
Imports System.Text.RegularExpressions
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports TXTextControl
Imports Newtonsoft.Json
Imports eAgentur.Net.Tools
Imports eAgentur.Meldewesen
Imports eAgentur.Net
Imports eAgentur.Meldewesen.mdReporting
Imports System.Xml.Serialization.Advanced
Imports System.Security.Cryptography.Xml
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports mimevel
Imports mimevel.einvoice
Imports mimevel.interfaces
Imports eAgentur.Net.BankTools
Imports System.Drawing
Imports System.Windows.Input
Imports System.Windows.Forms
Imports System.Security.Claims
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports mimevel.common.Exceptions
Imports System.Globalization.DateTimeFormatInfo
Imports System.ServiceModel.Security


Public Class clTaxDeclarationFEIN

#Region "Constructor"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each clFEINFile gets this same clFEINHeader instance, so its Kopf property returns it
    ''' instead of querying the header row again. bUseProgress is passed to every file. When it is
    ''' True, reading a file's Values shows a cancellable progress dialog that throws
    ''' clReportingAbortException on cancel. DataBlock is kept in oDataBlock because GetFiles needs
    ''' it for counters, queries and validation.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal rdGS As clRowData, ByVal MK As clRowData, ByVal lstReports As List(Of clRowData), Optional ByVal bUseProgress As Boolean = False)

        oDataBlock = DataBlock

        ' rdGS becomes the transmitter. GetFiles writes its Address.Firma as DatenLieferant into
        ' every TransferHeader it builds.
        Transmitter = New clFEINOrganisation(DataBlock, rdGS)

        Header = New clFEINHeader(DataBlock, MK)
        Reports = New List(Of clFEINFile)

        For Each oReport In lstReports

            Reports.Add(New clFEINFile(DataBlock, oReport, Header, bUseProgress))
        Next

    End Sub

#End Region

#Region "Local Variables"

    Dim oDataBlock As clDataBlock

    Private Transmitter As clFEINOrganisation
    Private Header As clFEINHeader
    Private Reports As List(Of clFEINFile)

    ''' <summary>
    ''' Shared by all instances: for each clFEINFile it maps an account number (PP_P1802) to that
    ''' file's TX rows. GetFEINValueFromDataKey fills it lazily and RemoveCache clears it. Until
    ''' then, data changed after the first lookup for a file is not seen.
    ''' </summary>
    Private Shared dictValueCache As Dictionary(Of clFEINFile, Dictionary(Of Integer, List(Of clRowData)))

#End Region

#Region "Properties"
    ''' <summary>
    ''' Shared cache filled by clFEINValue.ReportingStructure and keyed by (plan part account
    ''' number, header period), so values of the same account and period reuse one structure object
    ''' instead of querying MA again.
    ''' </summary>
    Friend Shared CacheReportingStructure As Dictionary(Of Tuple(Of Integer, String), clFEINReportingStructure)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Export entry point. It builds the instance with progress enabled and lets GetFiles generate
    ''' and validate the documents. It then gives each accepted file a number, a name, a path and a
    ''' DMS type before passing it to clReporting.FillFIData. It returns the log path from the last
    ''' FillFIData call, or Nothing if no file reached that call.
    ''' </summary>
    Public Shared Function ReportingFEIN(ByVal DataBlock As clDataBlock, ByVal rdMK As clRowData, ByVal rdGS As clRowData,
                                       ByVal lstReports As List(Of clRowData), ByVal strPath As String, oAncestorFile As clFileTransmission,
                                       ByVal oPatchType As enSubmissionType) As String

        ' The constructor expects the organisation row before the header row, so rdGS and rdMK are
        ' passed in the reverse of this method's parameter order.
        Dim Report As New clTaxDeclarationFEIN(DataBlock, rdGS, rdMK, lstReports, True)

        Dim lstFiles = Report.GetFiles()
        Dim strLogfile As String = Nothing
        ' GetFiles returns Nothing when the tax office ID is missing or when the user ends the
        ' validation dialog with "Abbrechen" or the log option. The whole run is then aborted.
        If lstFiles Is Nothing Then
            Throw New clReportingAbortException
        End If

        ' The dialog counts one step per generated file. Cancelling it stops the loop after the
        ' current file, but rdMK is still saved below.
        Using pbStatus As New clProgressCallback(lstFiles.Count)
            pbStatus.ShowDialog()
            pbStatus.SubMessage = "Erzeuge Datei"
            For Each oFile In lstFiles
                ' GetCurrentFilenumber reads the highest number stored in the database, and the
                ' value set here is one above it. rdMK itself is written back only by the Save
                ' after the loop. Example: a stored maximum of 4 makes RG0_Q3803 become 5, and the
                ' file name uses 5.
                rdMK.SetFieldData(Fields.RG0_Q3803, GetCurrentFilenumber(DataBlock, rdMK) + 1)
                If oFile IsNot Nothing Then
                    ' The file's report row is reloaded by its MeldungsID only to reach its plan.
                    ' The reloaded clFEINFile gets a fresh header for rdMK and no progress dialog.
                    Dim oReports = New clFEINFile(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oFile.MeldungsID, xtbl.ML.Table), False), New clFEINHeader(DataBlock, rdMK), False)
                    ' The name comes from the plan's PL_P06Q2 and the number just assigned (see
                    ' GetFilename).
                    oFile.FileName = Report.GetFilename(oReports.Plan.Row.FieldData(Fields.PL_P06Q2).ValueString, rdMK.FieldData(Fields.RG0_Q3803).ValueInteger)
                    oFile.FileType = "xml"

                    ' strPath is joined directly to the file name here, while the error file name
                    ' below adds a separator when strPath lacks one.
                    oFile.FilePath = MakeExportPath(strPath & oFile.FileName)

                    oFile.File.DMSType = "Reporting_FEIN"

                    ' strLogfile is overwritten on every pass, so only the result for the last
                    ' file is returned.
                    strLogfile = clReporting.FillFIData(DataBlock, oFile, MakeExportPath(strPath), "")

                    ' Errortext is set, for example, by GetFiles for a file kept despite failed
                    ' validation. The text is then written next to the export as a .txt file.
                    If Not String.IsNullOrEmpty(oFile.Errortext) Then
                        ' Example: strPath "C:\out", type "abc" and number 5 give
                        ' "C:\out\Error_abc_ok_5.txt", because ".xml" in the computed name is
                        ' replaced by ".txt".
                        System.IO.File.WriteAllText(String.Format("{0}{1}Error_{2}", strPath, If(strPath.EndsWith(System.IO.Path.DirectorySeparatorChar), "", System.IO.Path.DirectorySeparatorChar), Report.GetFilename(oReports.Plan.Row.FieldData(Fields.PL_P06Q2).ValueString, rdMK.FieldData(Fields.RG0_Q3803).ValueInteger).Replace(".xml", ".txt")), oFile.Errortext)
                    End If
                End If
                pbStatus.Increment(1)
                If pbStatus.UserTerminated Then
                    Exit For
                End If
            Next
        End Using

        ' Persists the file number set on rdMK during the loop, also after a cancel.
        rdMK.Save(DataBlock)

        Return strLogfile

    End Function

    ''' <summary>
    ''' Liefert die letzte vergebene Dateinummer
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCurrentFilenumber(DataBlock As clDataBlock, rdMK As clRowData) As Integer
        ' Looks for header rows that share rdMK's RG0_Q3800 and MK_Q3815 values, sorted on the
        ' file number field. The first row of that result supplies the number.
        Dim oSelect As New clSQLQueryNew(MK.Table)
        oSelect.Where.AddSimplePart(Fields.RG0_Q3800, rdMK.FieldData(Fields.RG0_Q3800).ValueString)
        oSelect.Where.AddSimplePart(Fields.MK_Q3815, rdMK.FieldData(Fields.MK_Q3815).ValueString)
        oSelect.Sort.Add(Fields.RG0_Q3803, False)
        Dim rdMax As clRowData = oSelect.GetFirstRowData(DataBlock)


        ' With no matching row the result is 0, so the caller's first file gets number 1.
        If rdMax IsNot Nothing Then
            Return rdMax.FieldData(Fields.RG0_Q3803).ValueInteger
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Builds and validates one ELSTER document per report and returns those that passed, plus
    ''' those the user keeps with "Trotzdem erzeugen". Instead of a partial list it returns Nothing
    ''' for the whole call when a product lacks a tax office ID or when the dialog answer is 1000 or
    ''' 3000. bOnlyValidate only changes the dialog: it relabels the first button and hides the keep
    ''' option.
    ''' </summary>
    Public Function GetFiles(Optional ByVal bOnlyValidate As Boolean = False) As List(Of clFileTransmission)

        Dim lstReturn As New List(Of clFileTransmission)

        Dim lstError As New List(Of clError)
        For Each oReport In Reports

            Dim oFile As New clFileTransmission(oDataBlock)
            ' A counter value is taken for every report, including those later dropped by
            ' validation.
            oFile.Key = oFile.Table.GetCounterValue(oDataBlock)
            oFile.MeldungsID = oReport.Key
            oFile.Owner = oReport.Owner
            oFile.Produkt = oReport.Plan.Product
            ' The product row is looked up with the plan's product as both key and owner. Its
            ' organisation address supplies the receiving tax office.
            Dim rdProduct As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oReport.Plan.Product, oReport.Plan.Product, PR.Table), False)

            Dim oOrganisation As New clFEINOrganisation(oDataBlock, rdProduct)
            ' Address field B0602 holds the tax office ID that later becomes the Empfaenger id.
            ' When it is empty, no document can be addressed.
            Dim FACheck = oOrganisation.Address.FieldIsEmpty("B0602")

            If FACheck Then
                ShowError(New ArgumentException("AD.FinanzamtID"), _TF("Die Finanzamt-ID des Produkts {0} muss angegeben werden. Eine Meldungserzeugung ist sonst nicht möglich.", rdProduct.Key), True)
                Return Nothing
            End If

            ' The TransferHeader and the DatenTeil share one default namespace. oReport.TestReport
            ' is Nothing for non-test reports, and LINQ to XML ignores Nothing content, so the
            ' Testmerker element then simply does not appear. Reading oReport.DataHeader here is
            ' what collects and nests all report values, which may show the progress dialog.
            Dim MyXMLFile = New XDocument(
        New XDeclaration("1.0", "UTF-8", Nothing),
        New XElement(XName.Get("Elster", "http://www.elster.de/elsterxml/schema/v11"), New XAttribute("xmlns", "http://www.elster.de/elsterxml/schema/v11"),
        New XElement(XName.Get("TransferHeader", "http://www.elster.de/elsterxml/schema/v11"), New XAttribute("version", "11"),
                     New XElement(XName.Get("Verfahren", "http://www.elster.de/elsterxml/schema/v11"), "ElsterErklaerung"),
                     New XElement(XName.Get("DatenArt", "http://www.elster.de/elsterxml/schema/v11"), "FEIN"),
                     New XElement(XName.Get("Vorgang", "http://www.elster.de/elsterxml/schema/v11"), "send-Auth"),
                     oReport.TestReport,
                     New XElement(XName.Get("HerstellerID", "http://www.elster.de/elsterxml/schema/v11"), "00000"),
                     New XElement(XName.Get("DatenLieferant", "http://www.elster.de/elsterxml/schema/v11"), String.Join("; ", {Transmitter.Address.Firma})),
                     New XElement(XName.Get("Datei", "http://www.elster.de/elsterxml/schema/v11"),
                                  New XElement(XName.Get("Verschluesselung", "http://www.elster.de/elsterxml/schema/v11"), "CMSEncryptedData"),
                                  New XElement(XName.Get("Kompression", "http://www.elster.de/elsterxml/schema/v11"), "NO_BASE64"),
                                  New XElement(XName.Get("TransportSchluessel", "http://www.elster.de/elsterxml/schema/v11")))),
                     New XElement(XName.Get("DatenTeil", "http://www.elster.de/elsterxml/schema/v11"), New XElement(XName.Get("Nutzdatenblock", "http://www.elster.de/elsterxml/schema/v11"),
                                  New XElement(XName.Get("NutzdatenHeader", "http://www.elster.de/elsterxml/schema/v11"), New XAttribute("version", "11"),
                                               New XElement(XName.Get("NutzdatenTicket", "http://www.elster.de/elsterxml/schema/v11"), "_1_"),
                                               New XElement(XName.Get("Empfaenger", "http://www.elster.de/elsterxml/schema/v11"), New XAttribute("id", "F"), oOrganisation.Address.GetFieldData("B0602").ValueString)),
                                  New XElement(XName.Get("Nutzdaten", "http://www.elster.de/elsterxml/schema/v11"), oReport.DataHeader)))))


            ' XDocument.ToString omits the XML declaration, so it is prepended by hand with a
            ' CRLF.
            Dim strXMLFile = MyXMLFile.Declaration.ToString & vbCrLf & MyXMLFile.ToString

            ' Elements created without a namespace, such as Testmerker, serialize with an empty
            ' default-namespace declaration under the namespaced root. This textual replace strips
            ' those declarations so the elements fall into the root's namespace.
            Dim cleanedXMLFile = strXMLFile.RegexReplace("xmlns=""""", String.Empty)

            oFile.Type = clFileTransmission.enTransmissionType.enFOFEIN
            oFile.DocumentData = cleanedXMLFile
            ' The header ID is read from the data block's RG0_Q3000 field, not from the Header
            ' object.
            oFile.MeldungsKopfID = oDataBlock(RG0_Q3000).ValueString
            oFile.SubmissionType = clReporting.GetSubMissionType(Header.Row, oReport.Row)

            ' The plan's MeldungsTyp tells clElsterSession which schema and rules apply.
            Dim response = (New clElsterSession(oDataBlock, oReport.Identifier)).ValidateXML(cleanedXMLFile, oReport.Plan.MeldungsTyp)

            ' A file counts as valid only if the validation response contains no
            ' "FehlerRegelpruefung" and the status lacks the German validation-failure message.
            ' Either marker sends it to the error dialog.
            If (Not (response.ValidateResponse.Contains("FehlerRegelpruefung") OrElse response.Status.Contains("Es traten Fehler beim Validieren des XML auf"))) Then
                lstReturn.Add(oFile)

            Else
                Dim oError As New clError
                ' A non-empty rule-check response is turned into readable lines by FormatError,
                ' using a pooled data block acquired for this purpose. Otherwise the response
                ' object's own text is used.
                If IsNotEmpty(response.ValidateResponse) Then
                    Using oDB = clDataBlockPool.Acquire(Settings.UID)
                        oError.Description = String.Join(vbCrLf, {FormatError(oDB, response.ValidateResponse)})
                    End Using
                Else
                    oError.Description = response.ToString
                End If
                oFile.Errortext = _T("Fehler bei der Dateierstellung:") & vbCrLf & oError.Description

                ' The rejected XML is traced so the exact document that failed can be inspected.
                Trace(cleanedXMLFile)

                Dim lstOptions As New List(Of String)

                ' Options use the form "text|code" and the dialog returns the code. 1000 is always
                ' offered, 2000 only with the debug flag and outside validate-only runs, and 3000
                ' only when the error mentions Eric.Log.
                lstOptions.Add(_T(If(bOnlyValidate, "Prüfung abschließen", "Abbrechen")) & "|1000")

                If IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS") AndAlso Not bOnlyValidate Then
                    lstOptions.Add(_T("Trotzdem erzeugen") & "|2000")
                End If

                If oError.Description.ContainsCI("Eric.Log") Then
                    lstOptions.Add(_T("Logdatei aufrufen") & "|3000")
                End If

                Select Case mdTools.ShowInfo(GetRunningMainForm, _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie den Stammdaten-Prüfbericht, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf & "Alternativ können die Details angezeigt werden."), _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden"), _T("Technische Fehlermeldung:") & vbCrLf &
                                             String.Join(vbCrLf, {oError.Description}),
                                             Nothing, lstOptions.ToArray)

                    ' Returns Nothing rather than the files collected so far, so earlier valid
                    ' reports are discarded as well.
                    Case 1000
                        Return Nothing

                    ' The file is kept with its Errortext set, which makes ReportingFEIN write an
                    ' Error_ text file beside it.
                    Case 2000
                        lstReturn.Add(oFile)

                    Case 3000
                        ' The log is expected in the directory of the executing assembly. After
                        ' opening it, or reporting it missing, the run ends with Nothing.
                        If System.IO.File.Exists(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\eric.log") Then
                            StartProcessOnFile(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\eric.log")
                        Else
                            ShowError(_T("Die Datei konnte nicht gefunden werden."))
                        End If
                        Return Nothing
                End Select


            End If

        Next
        Return lstReturn

    End Function

    ''' <summary>
    ''' Berechnung des Dateinamens
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFilename(ByVal strMeldungstyp As String, ByVal nFileNumber As Integer) As String
        ' Example: strMeldungstyp "ABC" and number 5 give "abc_ok_5.xml". ReportingFEIN relies on
        ' the ".xml" suffix when it derives the error file name.
        Return String.Format("{0}_ok_{1}.xml", strMeldungstyp.ToLower, nFileNumber)
    End Function

    ''' <summary>
    ''' Turns an ELSTER rule-check XML into plain text, one block per element whose name contains
    ''' FehlerRegelpruefung. Field identifiers that lead to a stored MA row are expanded into that
    ''' structure's readable path, keyword, item type and account. Field identifiers without such a
    ''' row add nothing.
    ''' </summary>
    Public Function FormatError(DataBlock As clDataBlock, ByVal strXMLError As String) As String

        Dim dictErrors As New Dictionary(Of String, String)

        dictErrors.Add("Feldidentifikator", "Feld")
        dictErrors.Add("SemantischerIndex", "Beteiligter")
        dictErrors.Add("Text", "Text")


        ' strXMLError must be well-formed XML, because XElement.Parse throws on anything else.
        ' After parsing, the parameter is reused as the output buffer.
        Dim Tree = XElement.Parse(strXMLError)

        strXMLError = ""

        For Each Child In Tree.Elements

            If Child.Name.LocalName.Contains("FehlerRegelpruefung") Then
                For Each GrandChild In Child.Elements
                    If dictErrors.ContainsKey(GrandChild.Name.LocalName) Then
                        If GrandChild.Name.LocalName = "Feldidentifikator" Then
                            ' Only the last non-empty segment of the slash-separated identifier is
                            ' kept. Example: "a/b/E0100001" gives "E0100001".
                            Dim strKey As String = CType(GrandChild.Value.Split("/"c, StringSplitOptions.RemoveEmptyEntries)(GrandChild.Value.Split("/"c, StringSplitOptions.RemoveEmptyEntries).GetUpperBound(0)), String)

                            ' Keys starting with "E" are matched on their first eight characters
                            ' against MA_Q16P5, the item name written during the format import.
                            If strKey.StartsWith("E"c) Then
                                Dim temp = New clSQLQueryNew(MA.Table)

                                temp.Where.AddSimplePart(Fields.MA_Q16P5, strKey.Substring(0, 8))

                                If temp.GetFirstRowData(DataBlock) IsNot Nothing Then
                                    Dim oStructure = New clFEINReportingStructure(DataBlock, temp.GetFirstRowData(DataBlock))

                                    ' ReplaceVariableInText renders the stored path (MA_Q1814)
                                    ' with its $-variables replaced, so the message shows a
                                    ' readable location rather than raw placeholders.
                                    strXMLError &= String.Format("Pfad: {0}/{1} ({2})" & vbCrLf, oStructure.ReplaceVariableInText(Fields.MA_Q1814), oStructure.Keyword, oStructure.Postentyp)

                                    strXMLError &= String.Format("Ist-Konto (Posten): {0}" & vbCrLf, oStructure.IstKto)
                                End If

                            End If

                        Else
                            ' SemantischerIndex and Text are printed with their German labels.
                            ' Example: SemantischerIndex "2" becomes "Beteiligter: 2".
                            strXMLError &= String.Format("{0}: {1}" & vbCrLf, dictErrors(GrandChild.Name.LocalName), GrandChild.Value)
                        End If
                    End If
                Next
                ' A blank line separates consecutive rule-check errors.
                strXMLError &= vbCrLf
            End If
        Next


        ' Trim takes CR and LF characters off both ends, so the trailing separator of the last
        ' block disappears.
        Return strXMLError.Trim(vbCrLf.ToCharArray)

    End Function

    ''' <summary>
    ''' Strings up to nMaxLen come back unchanged. Longer ones are cut to their first nMaxLen-3
    ''' characters, then back to the last space inside them, and "..." is appended, so the result
    ''' never exceeds nMaxLen. Example: a 260-character text with nMaxLen 250 keeps at most 247
    ''' characters plus "...".
    ''' </summary>
    Public Shared Function ShortenString(ByVal strOrig As String, Optional ByVal nMaxLen As Integer = 250) As String
        If strOrig.Length > nMaxLen Then
            Dim strNew = strOrig.Substring(0, nMaxLen - 3)
            Return strNew.Substring(0, strNew.LastIndexOf(" "c)) & "..."
        Else
            Return strOrig
        End If
    End Function

#Region "Ausfmodul.xls"
    ''' <summary>
    ''' Without an argument the whole cache is dropped, and with one only that file's entry goes. If
    ''' the cache was never built, nothing happens.
    ''' </summary>
    Public Shared Sub RemoveCache(Optional ByVal oFile As clFEINFile = Nothing)
        If dictValueCache IsNot Nothing Then
            If oFile Is Nothing Then
                dictValueCache = Nothing
            Else
                dictValueCache.Remove(oFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first TX value of oFile booked on account nIstKto, optionally limited to a value
    ''' group (TX_Q76Q8) and to a parent group (DG_Q86Q8). An empty filter accepts any value.
    ''' Nothing is returned when the account has no matching row. Example: account 100 with rows in
    ''' groups "A" and "B" returns the "B" row for strGroupID "B".
    ''' </summary>
    Public Shared Function GetFEINValueFromDataKey(Datablock As clDataBlock, ByVal nIstKto As Integer, ByVal oFile As clFEINFile, Optional ByVal strGroupID As String = "", Optional ByVal strParentID As String = "") As clFEINValue

        If dictValueCache Is Nothing Then
            dictValueCache = New Dictionary(Of clFEINFile, Dictionary(Of Integer, List(Of clRowData)))
        End If

        ' The first call for a file loads all its TX rows in one query, joined to PP (inner) and
        ' DG (left), and indexes them by account. Later calls are served from memory until
        ' RemoveCache runs.
        If Not dictValueCache.ContainsKey(oFile) Then

            Dim dictAccountValues = New Dictionary(Of Integer, List(Of clRowData))
            Dim oSelect = New clSQLQueryNew(TX.Table)
            oSelect.From.AddTable(PP.Table, JOIN_TYPE.INNER_JOIN)
            oSelect.From.AddTable(DG.Table, JOIN_TYPE.LEFT_JOIN)
            oSelect.Where.AddSimplePart(Fields.TX_Q76Q0, oFile.Key)

            For Each rdValue In oSelect.GetRowDataList(Datablock)
                ' Rows are grouped by the plan part's account number PP_P1802, which is the number
                ' callers pass as nIstKto.
                Dim nKey = rdValue.FieldData(Fields.PP_P1802).ValueInteger
                If Not dictAccountValues.ContainsKey(nKey) Then
                    Dim lstValues = New List(Of clRowData)
                    lstValues.Add(rdValue)
                    dictAccountValues.Add(nKey, lstValues)
                Else
                    dictAccountValues(nKey).Add(rdValue)
                End If
            Next

            dictValueCache.Add(oFile, dictAccountValues)

        End If

        Dim dictAccounts = dictValueCache(oFile)
        If dictAccounts.ContainsKey(nIstKto) Then
            Dim lstRows = dictAccounts(nIstKto)
            For Each rdTX In lstRows
                If Not IsEmpty(strGroupID) Then
                    If Not rdTX.FieldData(Fields.TX_Q76Q8).ValueString = strGroupID Then
                        Continue For
                    End If
                End If
                If Not IsEmpty(strParentID) Then
                    If Not rdTX.FieldData(Fields.DG_Q86Q8).ValueString = strParentID Then
                        Continue For
                    End If
                End If
                Return New clFEINValue(Datablock, rdTX, oFile)
            Next
        End If
        Return Nothing

    End Function

    Public Shared Function GetTyp(dDate As Date, nType As Integer) As String
        ' Example: a date in 2023 with type 90 gives "FEIN_90_2023". This is the key of the
        ' reporting type row and of every imported MA row, so the same date and type must be used
        ' throughout.
        Return String.Format("{0}_{1}_{2}", "FEIN", nType, dDate.Year)
    End Function

    ''' <summary>
    ''' Imports one FEIN format description workbook in three progress stages: build rows in the
    ''' bulk, replace rows of an earlier import for the same year, then save. Cancelling the first
    ''' or second stage leaves the method before Bulk.Save, so nothing is stored.
    ''' </summary>
    Public Sub ProcessFormatDescription(Datablock As clDataBlock, dDate As Date, strFilePath As String)
        Dim nType As Integer = 90
        ' The type is 95 when "95" appears anywhere in the path, including folder names, and 90
        ' otherwise.
        If strFilePath.Contains("95") Then
            nType = 95
        End If
        Dim Tables = GetTables(GetDocument(strFilePath))

        Dim Bulk As New clRowObjectsBulk

        Using Progress As clProgressCallback = GetNewProgressCallback(Tables.Count, _TF("Import {0} {1} 1/3", "FEIN", dDate.Year), _T("Verarbeite Formatbeschreibung"))

            ' FillPath only updates MA rows already in the bulk, so a "- Texte" sheet affects only
            ' fields from "- Felder" sheets that come before it in the workbook.
            For Each Table In Tables
                Progress.IncrementQuick(1)
                If Table.DataTable.TableName.EndsWith("- Felder") Then
                    FillRows(Datablock, dDate, nType, Table, Bulk)
                ElseIf Table.DataTable.TableName.EndsWith("- Texte") Then
                    FillPath(Datablock, dDate, Table, Bulk)
                End If

                If Progress.UserTerminated Then
                    Exit Sub
                End If
            Next

            ' Rows that received no path from any "- Texte" sheet get their context as path, so
            ' ModelPaths can later be derived for every imported row.
            FixPaths(Bulk)

            ' Adds the reporting type row for this year and type only if none exists yet.
            CreateReportingType(Datablock, dDate, nType, Bulk)

        End Using

        Using Progress As clProgressCallback = GetNewProgressCallback(Bulk.DeDupe.Count, _TF("Import {0} {1} 2/3", "FEIN", dDate.Year), _T("Prüfe Duplikate"))

            ' Must run after all rows are built, because it compares each new MA row with stored
            ' rows of the same year.
            If Not CheckForOldDescription(Datablock, dDate, Progress, Bulk) Then
                Exit Sub

            End If

        End Using

        Using Progress As clProgressCallback = GetNewProgressCallback(Bulk.DeDupe.Count, _TF("Import {0} {1} 3/3", "FEIN", dDate.Year), _T("Speichere Formatbeschreibungen"))

            ' Everything collected, including the deletions queued by CheckForOldDescription, is
            ' written in a single bulk save.
            Bulk.Save(Datablock, Nothing, Progress, True, Nothing)

        End Using

    End Sub

    ''' <summary>
    ''' The row is keyed by GetTyp and filled with fixed values and a German description. A second
    ''' import for the same year and type finds the stored row and adds nothing.
    ''' </summary>
    Public Sub CreateReportingType(Datablock As clDataBlock, dDate As Date, nType As Integer, oBulk As clRowObjectsBulk)
        Dim oSelect As New clSQLQueryNew(MT.Table)
        oSelect.Where.AddSimplePart(Fields.MT_Q2000, GetTyp(dDate, nType), mdPublicEnums.enClause_Operator.Clause_Equals)

        If oSelect.GetFirstRowData(Datablock) Is Nothing Then

            Dim rd As clRowData = clRowData.GetRowForAddNew(Datablock, MT.Table, MT.Table.DefaultOwner)
            rd.Key = GetTyp(dDate, nType)

            rd.SetFieldData(Fields.MT_Q2800, "Finanzamt - FEIN")
            rd.SetFieldData(Fields.MT_Q2801, 7)
            rd.SetFieldData(Fields.MT_Q2802, 31)
            rd.SetFieldData(Fields.MT_Q2803, "FO_FEIN")
            rd.SetFieldData(Fields.MT_Q2804, "// Kurzbeschreibung" & vbCrLf &
        "Eine Erklärung zur gesonderten und einheitlichen Feststellung muss abgegeben werden, wenn mehrere Personen Einkünfte aus einer Einkunftsquelle erhalten. Wenn Personengesellschaften oder Gemeinschaften einkommensteuerpflichtig sind, wird eine gesonderte und einheitliche Feststellungserklärung abgegeben. Sie stellt eine separate Erklärungsform dar, die auf einem eigenen Formular unter einer eigenen Steuernummer angefertigt wird." & vbCrLf &
        "Für jedes Unternehmen, jede Gesellschaft, jede Gemeinschaft oder jeden Gegenstand der Einkünfteerzielung wird eine eigene Feststellungserklärung erforderlich. Das ist z.B. der Fall, wenn ein Ehepaar gemeinsam eine Photovoltaik-Anlage betreibt oder ein Geschwisterpaar ein gemeinsames Haus vermietet. Dies ist auch z. B. bei der OHG, KG, GbR oder der GmbH &amp; Co. KG oder einer Mieteinnahmegemeinschaft oder atypische stillen Gesellschaft der Fall." & vbCrLf &
        "// Rechtliche Grundlagen" & vbCrLf &
        "§§ 179, 180, 181, 182 AO; R B 154 ErbStR 2011, §35 EStG,  § 180 Abs. 2 AO; LfSt Bayern, Verfügung v. 8.2.2016, S 0619.1.1-1/6 St42 und LfSt Bayern, Verfügung v. 16.12.2014, S 0121.1.1-2/4 St42." & vbCrLf &
        "Formular Elster: ESt 1 B, und Anlagen FB (Feststellungsbeteiligte) und FE 1 (Einkünfte)." & vbCrLf &
        "Voraussetzungen:" & vbCrLf &
        "- Beteiligte an Personengesellschaften und Gemeinschaften," & vbCrLf &
        "- mit einkommensteuerpflichtigen oder körperschaftsteuerpflichtigen Einkünften," & vbCrLf &
        "- mit ausländischen Einkünften, die nach einem DBA freigestellt, aber bei der Festsetzung der Steuern der beteiligten Personen von Bedeutung sind," & vbCrLf &
        "- für die am Schluss des Feststellungszeitraums ein verbleibender verrechenbarer Verlust festzustellen ist." & vbCrLf &
        "Für die vollständige Abgabe einer Feststellungserklärung sind Angaben auf mindestens folgenden Anlagen erforderlich:" & vbCrLf &
        "- Hauptvordruck" & vbCrLf &
        "- Anlage FB" & vbCrLf &
        "- Einkünfte/Anlage FE 1" & vbCrLf &
        "Sie können bis zu 500 Beteiligte angeben; ab dem Feststellungszeitraum 2018 ist die Erklärung von bis zu 1.500 Beteiligte möglich." & vbCrLf &
        "// Inhalte der Meldung" & vbCrLf &
        "In der Feststellungserklärung werden alle Ausgaben und Einnahmen der Gesellschaft oder Gemeinschaft erfasst. Auch die Ausgaben von Beteiligten, die diese aus dem Privatvermögen gezahlt haben, sowie Sonderbetriebseinnahmen und -ausgaben werden erfasst. Aus den Angaben wird der gemeinsame Gewinn/Verlust errechnet." & vbCrLf &
        "// Fristen" & vbCrLf &
        "Muss, wie die Einkommensteuererklärung, bis zum 31. Mai des Folgejahres beim Feststellungsfinanzamt eingereicht werden." & vbCrLf &
        "// Meldeweg / Schnittstellen" & vbCrLf &
        "Per Elster: die Abgabe der Feststellungserklärung erfolgt elektronisch und authentifiziert. Das bedeutet, dass die Steuerpflichtigen die gesonderte und einheitliche Feststellungserklärung nicht auf gedruckten Formularen abgeben können, sondern dies rein elektronisch durchführen." & vbCrLf &
        "Schnittstelle zu Elster per ERiC.")
            rd.SaveBulk(oBulk)
        End If

    End Sub


#End Region

#Region "Create fields, rows etc"
    ''' <summary>
    ''' The callback is started before it is returned. Callers wrap it in Using so it is disposed
    ''' when their stage ends.
    ''' </summary>
    Public Function GetNewProgressCallback(nCount As Integer, strMainMessage As String, strSubMessage As String) As clProgressCallback
        Dim Progress = New clProgressCallback(nCount, GetRunningMainForm) With {
            .MainMessage = strMainMessage,
                .SubMessage = strSubMessage}

        Progress.Start()
        Return Progress

    End Function
    ''' <summary>
    ''' Returns False only when the user cancels. For each new MA row (table "Q1") that matches a
    ''' stored row of the same year, type, item name and context, the stored row is queued for
    ''' deletion. Its account number MA_Q1808 is copied onto the new row, so plan parts that point
    ''' at that account still find their structure through clFEINValue.ReportingStructure.
    ''' </summary>
    Private Function CheckForOldDescription(Datablock As clDataBlock, dDate As Date, oProgress As clProgressCallback, oBulk As clRowObjectsBulk) As Boolean

        Dim oSelect As New clSQLQueryNew(MA.Table)
        oSelect.Where.AddSimplePart(Fields.MA_Q1811, dDate.Year, mdPublicEnums.enClause_Operator.Clause_Equals)
        ' With no stored rows for this year there is nothing to replace, so the check finishes at
        ' once.
        If oSelect.GetRowDataList(Datablock).Count = 0 Then
            Return True
        End If

        For i = 0 To oBulk.DeDupe.Count - 1
            oProgress.IncrementQuick(1)
            If oProgress.UserTerminated Then
                Return False
            End If


            If oBulk.DeDupe(i).TableID = "Q1" Then

                Dim oSelect2 As New clSQLQueryNew(MA.Table)
                oSelect2.Where.AddSimplePart(Fields.MA_Q1811, dDate.Year, mdPublicEnums.enClause_Operator.Clause_Equals)
                oSelect2.Where.AddSimplePart(Fields.MA_Q16Q2, oBulk.DeDupe(i).FieldData(Fields.MA_Q16Q2).ValueString, mdPublicEnums.enClause_Operator.Clause_Equals)
                oSelect2.Where.AddSimplePart(Fields.MA_Q16P5, oBulk.DeDupe(i).FieldData(Fields.MA_Q16P5).ValueString, mdPublicEnums.enClause_Operator.Clause_Equals)
                oSelect2.Where.AddSimplePart(Fields.MA_Q1801, oBulk.DeDupe(i).FieldData(Fields.MA_Q1801).ValueString, mdPublicEnums.enClause_Operator.Clause_Equals)

                If oSelect2.GetFirstRowData(Datablock) IsNot Nothing Then
                    ' Example: the new row got account 5012 during FillRows and the stored twin
                    ' has 4001. The stored row is deleted and the new row takes 4001.
                    oSelect2.GetFirstRowData(Datablock).DeleteBulk(oBulk)

                    oBulk.DeDupe(i).SetFieldData(Fields.MA_Q1808, oSelect2.GetFirstRowData(Datablock).FieldData(Fields.MA_Q1808).ValueString)
                End If
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Creates one MA row per usable line of a "- Felder" sheet, keyed by the year and the GetTyp
    ''' type. Lookup entries are created for enumeration formats, and a PY row for the item name.
    ''' Lines marked "(alt)", deleted lines and internal ERiC fields create nothing.
    ''' </summary>
    Private Sub FillRows(DataBlock As clDataBlock, dDate As Date, ByVal nType As Integer, oTable As FormatTable, oBulk As clRowObjectsBulk)

        ' The first word of the sheet name is the format code. Example: "ABC - Felder" gives
        ' "ABC". It prefixes the context and names the lookup groups, and FillPath uses it to
        ' match rows to their "- Texte" sheet.
        Dim strFormat As String = oTable.DataTable.TableName.Split(" "c)(0)

        For Each dr As DataRow In oTable.DataTable.Rows

            'continue for alt
            If MakeText(dr("Name")).Contains("(alt)") Then
                Continue For
            End If
            'continue for GELOESCHT
            If MakeText(dr("Änderungsinformation")) = "GELOESCHT" Then
                Continue For

            End If
            'continue for internal ERiC fields
            If MakeText(dr("Internes ERiC Feld")) = "Ja" Then
                Continue For

            End If

            ' The name passed here, "FEIN_" plus the format, combines with the item name into the
            ' same key that TransformData puts into the lookup tag.
            If MakeText(dr("Format")).Contains("Enumeration") Then
                CreateLookupEntry(DataBlock, MakeText(dr("Format")), String.Format("{0}_{1}", "FEIN", strFormat), dDate, MakeText(dr("Name")), oBulk)
            End If

            Dim rdMA As clRowData = clRowData.GetRowForAddNew(DataBlock, MA.Table, Nothing)
            rdMA.SetFieldData(Fields.MA_Q1811, dDate.Year)
            rdMA.SetFieldData(Fields.MA_Q16Q2, GetTyp(dDate, nType))

            ' Every imported row draws a fresh account number. CheckForOldDescription may replace
            ' it with the number of an existing twin.
            rdMA.SetFieldData(Fields.MA_Q1808, clPlanPart.GetNextAcctType(DataBlock, Settings.DBProps.CounterStartNavType.Value, "P1"))

            ' Columns are processed in sheet order. The lookup tag for "Formatkennzeichen" reads
            ' MA_Q1810, so it only works when "Format als regulärer Ausdruck" comes earlier in the
            ' sheet.
            For Each col As DataColumn In oTable.DataTable.Columns
                TransformData(DataBlock, col, dr, rdMA, strFormat, MakeText(dr("Name")), oBulk)

            Next

            rdMA.SaveBulk(oBulk)


            ' Uses the item name just written to MA_Q16P5 by TransformData.
            FillRowsPY(DataBlock, rdMA.FieldData(Fields.MA_Q16P5).ValueString, oBulk)
        Next

    End Sub

    ''' <summary>
    ''' Maps one cell to its MA field, if the column has a mapping, and normalizes three columns
    ''' first. Drucktext is shortened, Formatkennzeichen becomes a numeric data type, and Kontext
    ''' gets the format prefix. The transformed value is written back into the DataRow before it is
    ''' stored on rdMA.
    ''' </summary>
    Private Sub TransformData(DataBlock As clDataBlock, colMA As DataColumn, drMA As DataRow, rdMA As clRowData, strTableName As String, strCategory As String, oBulk As clRowObjectsBulk)

        Dim oField = FormatTableMapping(DataBlock, colMA)

        If oField IsNot Nothing Then

            Select Case oField.FieldID

                Case Fields.MA_Q1800
                    ' The print text is limited to 100 characters, cut at a word boundary by
                    ' ShortenString.
                    drMA(colMA) = ShortenString(MakeText(drMA(colMA)), 100)

                Case Fields.MA_Q1812
                    ' Only type "H" carries a template. When a lookup row (table "73") in the bulk
                    ' has a key that appears in this row's format regex, MA_Q1813 gets
                    ' "lookup,FEIN_<format>_<item name>". That is the key CreateLookupEntry gives
                    ' the lookup group.
                    If Not IsEmpty(DataTypeMapping(DataBlock, MakeText(drMA(colMA))).Value) Then
                        For Each oPart In oBulk.DeDupe
                            If oPart.TableID = "73" Then

                                If rdMA.FieldData(Fields.MA_Q1810).ValueString.Contains(oPart.FieldData("73801").ValueString) Then

                                    rdMA.SetFieldData(Fields.MA_Q1813, String.Format(DataTypeMapping(DataBlock, MakeText(drMA(colMA))).Value, "FEIN", strTableName, strCategory))
                                End If

                            End If
                        Next
                    End If

                    ' The letter is stored as its numeric type. Example: "D" becomes 5.
                    drMA(colMA) = DataTypeMapping(DataBlock, MakeText(drMA(colMA))).Key

                Case Fields.MA_Q1801
                    ' Example: format "ABC" with context "X/Y" gives "ABC/X/Y", and an empty
                    ' context gives "ABC". The first segment later becomes the declaration element
                    ' of the XML.
                    drMA(colMA) = String.Format("{0}{1}{2}", strTableName, IIf(IsEmpty(MakeText(drMA(colMA))), String.Empty, "/"), drMA(colMA))

            End Select
            rdMA.SetFieldData(oField, drMA(colMA))

        End If


    End Sub

    ''' <summary>
    ''' Reads a "- Texte" sheet: column 0 holds a sort number, column 1 a display name, column 2 the
    ''' item names concerned and column 4 a bracketed path. For MA rows in the bulk of the same
    ''' format whose item name appears in column 2, it stores the path with readable names and the
    ''' sort number.
    ''' </summary>
    Private Sub FillPath(DataBlock As clDataBlock, dDate As Date, oTable As FormatTable, oBulk As clRowObjectsBulk)
        Dim strFormat As String = oTable.DataTable.TableName.Split(" "c)(0)
        Dim dictNames As New Dictionary(Of String, String)

        For Each dr As DataRow In oTable.DataTable.Rows
            Dim strPath As String
            ' Rows without a path column get an empty path. The last segment of the split path is
            ' then the empty string.
            If dr.ItemArray.Length < 4 Then
                strPath = String.Empty
            Else
                strPath = MakeText(dr(4))
            End If

            Dim nSort As Integer = MakeInt(dr(0))
            ' Splitting on "]/" keeps the closing bracket only on the last segment. Example:
            ' "Grp[1]/Feld[1]" gives "Grp[1" and "Feld[1]".
            Dim oSplit = strPath.Split(New String() {"]/"}, StringSplitOptions.RemoveEmptyEntries)
            Dim oRegex As String = "\[[0-9]+\]"
            Dim CategoryName As String = MakeText(oSplit(oSplit.Length - 1))
            ' The first display name seen for a last segment wins, and later lines with the same
            ' segment do not overwrite it.
            If Not dictNames.ContainsKey(CategoryName) Then
                dictNames.Add(CategoryName, MakeText(dr(1)))
            End If

            ' Only MA rows whose context starts with this sheet's format code are changed, so the
            ' texts of one format never rename fields of another.
            For Each rdMA In From rd As clRowData In oBulk.DeDupe Where rd.TableID = "Q1"

                If MakeText(dr(2)).Contains(rdMA.FieldData(Fields.MA_Q16P5).ValueString) Then
                    If MakeText(rdMA.FieldData(Fields.MA_Q1801).ValueString.Split("/"c, StringSplitOptions.RemoveEmptyEntries)(0).Trim(" "c)) = strFormat Then

                        strPath = MakeText(dr(4))
                        For Each strPathSearch In oSplit
                            If dictNames.ContainsKey(strPathSearch) Then
                                ' Example: with dictNames["Feld[1]"] = "Feldtext", the path
                                ' "Grp[1]/Feld[1]" becomes "Grp[1]/Feldtext[1]". The bracketed
                                ' index is kept, and ModelPaths later reads it as the cardinality.
                                strPath = strPath.Replace(strPathSearch, dictNames(strPathSearch) & Regex.Match(strPathSearch, oRegex).Captures(0).Value)
                            End If
                        Next


                        ' An empty rebuilt path falls back to the row's context, just as FixPaths
                        ' does for rows never touched here.
                        If Not IsEmpty(strPath) Then
                            rdMA.SetFieldData(Fields.MA_Q1814, strPath)
                        Else
                            rdMA.SetFieldData(Fields.MA_Q1814, rdMA.FieldData(Fields.MA_Q1801))
                        End If
                        rdMA.SetFieldData(Fields.MA_Q1804, nSort)
                        rdMA.SaveBulk(oBulk)
                    End If
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Runs after all sheets. Any MA row in the bulk still without a path gets its context, so
    ''' ModelPaths never has an empty path to split.
    ''' </summary>
    Private Sub FixPaths(oBulk As clRowObjectsBulk)
        For Each rdCheck In From rd As clRowData In oBulk.DeDupe Where rd.TableID = "Q1"

            If IsEmpty(rdCheck.FieldData(Fields.MA_Q1814).ValueString) Then
                rdCheck.SetFieldData(Fields.MA_Q1814, rdCheck.FieldData(Fields.MA_Q1801).ValueString)
                rdCheck.SaveBulk(oBulk)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Ensures exactly one PY row per item name, reusing a stored or already-bulked row before
    ''' creating one, and sets both name fields to strName.
    ''' </summary>
    Private Sub FillRowsPY(Datablock As clDataBlock, ByVal strName As String, oBulk As clRowObjectsBulk)

        Dim dictFilters As New Dictionary(Of mdFieldmap.FieldMap.Entry, Object)
        dictFilters.Add(Datablock.FieldMap(Fields.PY_P5000), strName)

        Dim rdPY = NewOrExistingRow(Datablock, PY.Table, dictFilters, oBulk)

        rdPY.SetFieldData(Fields.PY_P5800, strName)
        rdPY.SaveBulk(oBulk)

    End Sub

    ''' <summary>
    ''' Creates the lookup group "&lt;strName&gt;_&lt;category&gt;" and one list entry per
    ''' enumeration line, keyed by group, key, year and description. Because the description is part
    ''' of the filter, a changed description produces a new entry instead of updating the old one.
    ''' </summary>
    Private Sub CreateLookupEntry(DataBlock As clDataBlock, strEnumeration As String, strName As String, dDate As Date, strCategory As String, oBulk As clRowObjectsBulk)

        Dim dictFilters As New Dictionary(Of mdFieldmap.FieldMap.Entry, Object)

        dictFilters.Add(DataBlock.FieldMap(Fields.LG_79000), strName & "_" & strCategory)
        Dim rdLG = NewOrExistingRow(DataBlock, LG.Table, dictFilters, oBulk)

        rdLG.SaveBulk(oBulk)

        ' The first and last lines of the enumeration text are skipped, and only the lines between
        ' them become entries.
        Dim lstRows = strEnumeration.Split(vbLf)

        For i = 1 To lstRows.Length - 2

            Dim strData = lstRows(i)
            Dim lstData = strData.Split(" "c, StringSplitOptions.RemoveEmptyEntries)

            ' The second space-separated token is the entry key. Example: the line "* 1 [ja]"
            ' gives key "1".
            Dim key = lstData(1)
            dictFilters = New Dictionary(Of mdFieldmap.FieldMap.Entry, Object)
            dictFilters.Add(DataBlock.FieldMap(Fields.LL_73679), strName & "_" & strCategory)
            dictFilters.Add(DataBlock.FieldMap(Fields.LL_73801), key)
            dictFilters.Add(DataBlock.FieldMap(Fields.LL_73806), dDate.Year)

            ' The description is the line without its first two characters, with brackets turned
            ' into spaces. Example: "* 1 [ja]" becomes "1  ja".
            dictFilters.Add(DataBlock.FieldMap(Fields.LL_73802), ShortenString(lstRows(i).Substring(2).Replace("[", " ").Replace("]", " ").Trim(" "c), 250))

            Dim rdLL = NewOrExistingRow(DataBlock, LL.Table, dictFilters, oBulk)

            rdLL.SaveBulk(oBulk)

        Next

    End Sub

    ''' <summary>
    ''' Finds a row matching every filter, first in the database, then among rows of the same table
    ''' already in the bulk, and otherwise returns a new row with the filter values set. A new row
    ''' is not saved here, so callers must call SaveBulk. Searching the bulk keeps repeated imports
    ''' of the same value within one run from creating duplicates.
    ''' </summary>
    Private Function NewOrExistingRow(DataBlock As clDataBlock, oTable As mdFieldmap.TableMap.Entry, dictFilters As Dictionary(Of mdFieldmap.FieldMap.Entry, Object), oBulk As clRowObjectsBulk) As clRowData
        Dim oSelect As New clSQLQueryNew(oTable)
        For Each oFilter In dictFilters
            oSelect.Where.AddSimplePart(oFilter.Key.FieldID, oFilter.Value, mdPublicEnums.enClause_Operator.Clause_Equals)
        Next

        Dim rdGet As clRowData = oSelect.GetFirstRowData(DataBlock)
        If rdGet IsNot Nothing Then
            Return rdGet
        Else
            ' Bulk rows match when each filter field's ValueString equals the filter value as
            ' text. Example: a year filter of 2023 matches the text "2023".
            For Each oRow In oBulk.DeDupe
                If oRow.TableID = oTable.TableID Then
                    Dim bIsOK As Boolean = True
                    For Each oFilter In dictFilters
                        Dim fdCheck = oRow.FieldData(oFilter.Key)
                        If Not fdCheck.ValueString = MakeText(oFilter.Value) Then
                            bIsOK = False
                        End If
                    Next
                    If bIsOK Then
                        Return oRow
                    End If
                End If
            Next


            Dim rdNew As clRowData = clRowData.GetRowForAddNew(DataBlock, oTable, Nothing)

            For Each oFilter In dictFilters
                rdNew.SetFieldData(oFilter.Key, oFilter.Value)
            Next

            Return rdNew
        End If
    End Function

    ''' <summary>
    ''' Only these eight sheet columns are stored. TransformData ignores every other column.
    ''' </summary>
    Private Function FormatTableMapping(DataBlock As clDataBlock, coMA As DataColumn) As mdFieldmap.FieldMap.Entry

        Select Case coMA.ColumnName
            Case "Kontext"
                Return DataBlock.FieldMap(Fields.MA_Q1801)

            Case "Name"
                Return DataBlock.FieldMap(Fields.MA_Q16P5)

            Case "Beschreibung"
                Return DataBlock.FieldMap(Fields.MA_Q1809)

            Case "Format als regulärer Ausdruck"
                Return DataBlock.FieldMap(Fields.MA_Q1810)

            Case "Formatkennzeichen"
                Return DataBlock.FieldMap(Fields.MA_Q1812)

            Case "Pflichtfeld"
                Return DataBlock.FieldMap(Fields.MA_Q1803)

            Case "Drucktext"
                Return DataBlock.FieldMap(Fields.MA_Q1800)

            Case "Änderungsinformation"
                Return DataBlock.FieldMap(Fields.MA_Q1815)

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Turns a "Formatkennzeichen" letter into a numeric data type. Only "H" adds a lookup tag
    ''' template, which TransformData fills with "FEIN", the format and the item name.
    ''' </summary>
    Private Function DataTypeMapping(DataBlock As clDataBlock, strType As String) As KeyValuePair(Of Integer, String)

        Select Case strType
            Case "X", "Y", "J"
                Return New KeyValuePair(Of Integer, String)(3, String.Empty)

            Case "H"
                Return New KeyValuePair(Of Integer, String)(1, "lookup,{0}_{1}_{2}")

            Case "B", "O", "Z"

                Return New KeyValuePair(Of Integer, String)(1, String.Empty)


            Case "P", "%", "U", "M", "N", "V", "F", "R", "S"
                Return New KeyValuePair(Of Integer, String)(6, String.Empty)

            Case "D", "T"
                Return New KeyValuePair(Of Integer, String)(5, String.Empty)

            Case "G", "I", "A"

                Return New KeyValuePair(Of Integer, String)(2, String.Empty)
            Case "C"
                Return New KeyValuePair(Of Integer, String)(8, String.Empty)

            ' Any other letter, including an empty cell, throws and stops the whole import.
            Case Else
                Throw New ArgumentException(String.Format("'Formatkennzeichen': Kennzeichen {0} ist nicht im Mapping abgebildet. Wenden Sie sich an den dalmeRia-Support.", strType))

        End Select

    End Function

#End Region

#Region "XML Methodes"

    Private Function GetDocument(strFilePath As String) As Xml.XmlDocument
        Dim oXmlDoc As New Xml.XmlDocument
        oXmlDoc.Load(strFilePath)
        Return oXmlDoc
    End Function

    ''' <summary>
    ''' These prefixes let the XPath in GetTables address SpreadsheetML workbook elements. The "ss"
    ''' prefix must match FormatTable.NS.
    ''' </summary>
    Private Function GetNameSpaceManager(oXmlDoc As Xml.XmlDocument) As Xml.XmlNamespaceManager
        Dim oNameSpace = New Xml.XmlNamespaceManager(oXmlDoc.NameTable)
        oNameSpace.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
        oNameSpace.AddNamespace("x", "urn:schemas-microsoft-com:office:excel")
        oNameSpace.AddNamespace("html", "http://www.w3.org/TR/REC-html40")
        Return oNameSpace
    End Function

    ''' <summary>
    ''' Returns one FormatTable for each Table element directly under a Worksheet of the workbook
    ''' root, in workbook order. ProcessFormatDescription depends on that order.
    ''' </summary>
    Private Function GetTables(oXmlDoc As Xml.XmlDocument) As List(Of FormatTable)
        Dim lstReturn As New List(Of FormatTable)
        Dim oNameSpace = GetNameSpaceManager(oXmlDoc)


        For Each oSheet As Xml.XmlNode In oXmlDoc.SelectNodes(String.Format("{0}:Workbook/{0}:Worksheet", FormatTable.NS), oNameSpace)
            For Each oChildNode As Xml.XmlNode In oSheet.ChildNodes
                If oChildNode.Name = "Table" Then
                    lstReturn.Add(New FormatTable(oSheet, oChildNode))

                End If

            Next
        Next

        Return lstReturn

    End Function

#End Region

#End Region

#Region "Subclasses"

    ''' <summary>
    ''' Wraps a header row. Its Period selects the year of the reporting structures and forms the
    ''' key of CacheReportingStructure.
    ''' </summary>
    <TableID("Q3")>
    Public Class clFEINHeader
        Inherits clRowObjectsBase

        Public Sub New()
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        Private lReports As List(Of clFEINFile)


        ''' <summary>
        ''' Loaded once by joining MK with ML and filtering on this header's identifier. Each loaded
        ''' file receives this header as its Kopf.
        ''' </summary>
        Public ReadOnly Property Reports As List(Of clFEINFile)
            Get
                If lReports IsNot Nothing Then
                    Return lReports
                End If

                lReports = New List(Of clFEINFile)
                Dim sqSelect As New clSQLQueryNew(eAgentur.xtbl.MK.Table)
                sqSelect.From.AddTable(ML.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                sqSelect.Fields.AddRange(ML.Table.NormalFields)
                sqSelect.Where.AddSimplePart(Identifier)
                For Each rdReport In sqSelect.GetRowDataList(DataBlock)
                    lReports.Add(New clFEINFile(DataBlock, rdReport, Me))
                Next

                Return lReports
            End Get
        End Property

        <FieldID(Fields.RG0_Q3800)>
        Public Property Period As String

        <FieldID(Fields.RG0_Q3803)>
        Public Property Filenumber As Integer
    End Class

    ''' <summary>
    ''' Wraps one report row. It supplies the plan, the header, the TX values and, through
    ''' DataHeader, the nested XML payload. Properties marked by field IDs are filled from the row
    ''' by the base class.
    ''' </summary>
    <TableID("Q0")>
    Public Class clFEINFile
        Inherits clRowObjectsBase

        Public Sub New()
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData, Optional oHeader As clFEINHeader = Nothing, Optional ByVal bUseProgress As Boolean = False)
            MyBase.New(DataBlock, oRow)
            oKopf = oHeader
            UseProgress = bUseProgress
        End Sub

        Dim UseProgress As Boolean = False

        Private oKopf As clFEINHeader
        ''' <summary>
        ''' Returns the header given to the constructor, or loads it once from MeldungsKopfID and
        ''' the file's owner.
        ''' </summary>
        Public ReadOnly Property Kopf As clFEINHeader
            Get
                If oKopf IsNot Nothing Then
                    Return oKopf
                Else
                    oKopf = New clFEINHeader(DataBlock, DataBlock.QueryRow(New clRowIdentifier(MeldungsKopfID, Owner, "Q0"), False))
                    Return oKopf
                End If
            End Get
        End Property

        Private oPlan As clPlan
        Public ReadOnly Property Plan As clPlan
            Get
                If oPlan IsNot Nothing Then
                    Return oPlan
                End If

                oPlan = New clPlan(DataBlock, DataBlock.QueryRow(New clRowIdentifier(PlanID, PL.Table), False))
                Return oPlan
            End Get
        End Property

        Private lStructure As List(Of clFEINReportingStructure)
        ''' <summary>
        ''' Loaded once: all MA rows of the plan's type for the year of the header period's first
        ''' date.
        ''' </summary>
        Public ReadOnly Property ReportingStructure As List(Of clFEINReportingStructure)
            Get
                If lStructure IsNot Nothing Then
                    Return lStructure
                End If

                lStructure = New List(Of clFEINReportingStructure)
                Dim sqSelect As New clSQLQueryNew(eAgentur.xtbl.MA.Table)
                sqSelect.Where.AddSimplePart(Fields.MA_Q16Q2, Plan.MeldungsTyp)
                sqSelect.Where.AddSimplePart(Fields.MA_Q1811, New clCalcTerms(Kopf.Period).FirstDate.Year)


                For Each rdReport In sqSelect.GetRowDataList(DataBlock)
                    lStructure.Add(New clFEINReportingStructure(DataBlock, rdReport))
                Next

                Return lStructure
            End Get
        End Property

        ''' <summary>
        ''' Adds a Testmerker element, without a namespace, only when the test flag is set. GetFiles
        ''' removes the resulting empty namespace declaration.
        ''' </summary>
        Public ReadOnly Property TestReport As XElement
            Get
                If IsTestReport Then
                    Return New XElement(New XElement(XName.Get("Testmerker"), "700000004"))
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property DataHeader As XElement
            Get
                ' The plan type is split on "_". Example: "FEIN_90_2023" gives the root element
                ' "E90" with version "2023", in a namespace built from those two parts.
                Dim lstTypes = Plan.MeldungsTyp.Split("_", StringSplitOptions.RemoveEmptyEntries)

                Dim nspace As XNamespace = String.Format("http://finkonsens.de/elster/elstererklaerung/fein/e{0}/v{1}", lstTypes(1), lstTypes(2))
                Dim oHeader = New XElement(nspace + ("E" & lstTypes(1)), New XAttribute("version", lstTypes(2)))

                For Each oElement In ReportItems
                    oHeader.Add(oElement)
                Next

                ' Descendants runs top-down, so every element without a namespace takes its
                ' parent's namespace after the parent has been renamed. The whole payload thus
                ' ends up in the root's namespace.
                For Each par As XElement In oHeader.Descendants
                    If par.Name.Namespace = "" Then
                        par.Attributes("xlmns").Remove()
                        par.Name = par.Parent.Name.Namespace + par.Name.LocalName
                    End If
                Next

                Return oHeader
            End Get
        End Property

        ''' <summary>
        ''' One element per group of values, named after the declaration (the first segment of the
        ''' data model). AddValueToHeader nests each value in it.
        ''' </summary>
        Public ReadOnly Property ReportItems As List(Of XElement)
            Get
                Dim lstReturn = New List(Of XElement)

                For Each oPair In Values
                    Dim oReportElement = New XElement(oPair.Key.Declaration)
                    For Each oValue In oPair.Value
                        AddValueToHeader(oReportElement, oValue)
                    Next
                    lstReturn.Add(oReportElement)


                Next

                Return lstReturn

            End Get
        End Property

        ''' <summary>
        ''' Rebuilt on every access, with no cache. With UseProgress set, a dialog counts the rows
        ''' and cancelling throws clReportingAbortException, which aborts the whole generation.
        ''' </summary>
        Public ReadOnly Property Values As List(Of KeyValuePair(Of clFEINValue.clFEINValueIdentifier, List(Of clFEINValue)))
            Get
                Dim lstReturn = New List(Of KeyValuePair(Of clFEINValue.clFEINValueIdentifier, List(Of clFEINValue)))
                If Not UseProgress Then
                    For Each rdTX In InternalValues
                        ComputeValue(lstReturn, rdTX)
                    Next
                Else
                    Using oProgress = New clProgressCallback(InternalValues.Count, GetRunningMainForm)
                        oProgress.MainMessage = _T("Verarbeite Daten")
                        oProgress.Start()
                        For Each rdTX In InternalValues
                            oProgress.IncrementQuick(1)
                            ComputeValue(lstReturn, rdTX)
                            If oProgress.UserTerminated Then
                                Throw New clReportingAbortException
                            End If
                        Next
                    End Using
                End If

                Return lstReturn
            End Get
        End Property

        Private lstInternalValues As List(Of clRowData)
        ''' <summary>
        ''' Loaded once: the TX rows of this file, joined with their plan parts and sorted by
        ''' account number, so values are processed in account order.
        ''' </summary>
        Private ReadOnly Property InternalValues As List(Of clRowData)
            Get
                If lstInternalValues IsNot Nothing Then
                    Return lstInternalValues
                End If

                Dim sqSelect As New clSQLQueryNew(TX.Table)
                sqSelect.Fields.AddRange(TX.Table.Fields)
                sqSelect.From.AddTable(PP.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                sqSelect.Where.AddSimplePart(Fields.TX_Q76Q0, Key)
                sqSelect.Sort.Add(Fields.PP_P1802)
                lstInternalValues = sqSelect.GetRowDataList(DataBlock)
                Return lstInternalValues
            End Get
        End Property

        ''' <summary>
        ''' Creates the value for one TX row and files it under a (group, declaration) pair in
        ''' lstOut. The pair list keeps first-seen order, which becomes the element order in
        ''' ReportItems.
        ''' </summary>
        Private Sub ComputeValue(ByRef lstOut As List(Of KeyValuePair(Of clFEINValue.clFEINValueIdentifier, List(Of clFEINValue))), rdTX As clRowData)
            Dim oValue = New clFEINValue(DataBlock, rdTX, Me)
            ' An empty Forms accepts every declaration. Otherwise only declarations in the comma
            ' list are included. Example: with Forms "A,B", a value of declaration "C" is skipped.
            If IsEmpty(MakeText(Forms)) OrElse Forms.Split(","c, StringSplitOptions.RemoveEmptyEntries).Contains(oValue.ReportingStructure.Declaration) Then
                Dim bAppended As Boolean = False
                For Each oPair In lstOut
                    If oPair.Key.Declaration = oValue.ReportingStructure.Declaration Then
                        ' A value joins a pair of the same declaration if the group IDs are equal,
                        ' if the pair's group is the topmost ancestor of the value's group, or if
                        ' the first path level occurs only once. The loop does not stop at the
                        ' first match, so a value can join several pairs.
                        If oPair.Key.GroupID = oValue.GroupID OrElse oPair.Key.GroupID = oValue.Group.GetGrandParent.Key OrElse (oValue.ReportingStructure.ModelPaths.Count > 0 AndAlso oValue.ReportingStructure.ModelPaths(0).Cardinality = 1) Then
                            oPair.Value.Add(oValue)
                            bAppended = True
                        End If
                    End If
                Next
                ' With no matching pair the value starts a new one, keyed by its own group ID,
                ' declaration and group.
                If Not bAppended Then

                    Dim lstValues As New List(Of clFEINValue)
                    lstValues.Add(oValue)
                    Dim oNewPair = New KeyValuePair(Of clFEINValue.clFEINValueIdentifier, List(Of clFEINValue))(New clFEINValue.clFEINValueIdentifier(oValue.GroupID, oValue.ReportingStructure.Declaration, oValue.Group), lstValues)
                    lstOut.Add(oNewPair)
                End If

            End If
        End Sub


        ''' <summary>
        ''' Kennzeichnung als Testmerker
        ''' </summary>
        ''' <remarks></remarks>
        <FieldID(Fields.Q0_Q0214)>
        Public Property IsTestReport As Boolean

        <FieldID(Fields.PL_Q06P0)>
        Public Property PlanID As String

        <FieldID(Fields.MK_Q06Q3)>
        Public Property MeldungsKopfID As String

        <FieldID(Fields.Q0_Q0814)>
        Public Property Forms As String

        ''' <summary>
        ''' Recursive. nDepth starts at 1 because ModelParts(0), the declaration, is already Parent.
        ''' Example: data model "ABC/X/Y", field "F1", value "5" gives ABC &gt; X &gt; Y &gt; F1
        ''' with text 5. Group IDs are stored as XML comments, which later calls search to decide
        ''' whether a value joins an existing repeated element or starts a new one.
        ''' </summary>
        Private Function AddValueToHeader(Parent As XElement, oValue As clFEINValue, Optional nDepth As Integer = 1) As XElement
            ' The last level is reached, so the leaf element is named after the plan part type and
            ' holds the value.
            If nDepth = oValue.ReportingStructure.ModelParts.Length Then
                Dim XNewReport = New XElement(oValue.Field, oValue.Value)
                If Not oValue.Group Is Nothing AndAlso IsNotEmpty(oValue.GroupID) Then
                    Dim bAppended As Boolean = False

                    ' The group comment is written only if Parent has no comment anywhere below it
                    ' yet.
                    If Enumerable.Any(Parent.DescendantNodes.OfType(Of XComment)) Then
                        bAppended = True
                    End If
                    If Not bAppended Then

                        Dim oGroupComment = New XComment(oValue.GroupID)
                        Parent.Add(oGroupComment)

                        If Parent.Parent IsNot Nothing Then
                            ' The same comment also goes on the grandparent. Because it already
                            ' has a parent, LINQ to XML adds a copy.
                            Parent.Parent.Add(oGroupComment)
                        End If


                    End If

                End If

                Parent.Add(XNewReport)
            ElseIf oValue.ReportingStructure.DataModel.EndsWith("/Bet") AndAlso Not oValue.ReportingStructure.Declaration = "FE_KAP" Then
                Dim XSubGroup = New XElement(oValue.ReportingStructure.ModelParts(nDepth))
                Parent.Add(XSubGroup)
                AddValueToHeader(XSubGroup, oValue, nDepth + 1)
            Else
                Dim XSubGroup As XElement = Nothing
                If Parent.Elements(oValue.ReportingStructure.ModelParts(nDepth)).Any Then

                    ' Existing siblings are searched only for grouped values at a level with
                    ' cardinality above 1. Otherwise the first existing element is reused.
                    If Not oValue.Group Is Nothing AndAlso oValue.ReportingStructure.ModelPaths.Count > nDepth AndAlso oValue.ReportingStructure.ModelPaths(nDepth).Cardinality > 1 Then
                        Dim bAppended As Boolean = False
                        Dim bFound As Boolean = False
                        For Each oExistingChild As XElement In Parent.Elements(oValue.ReportingStructure.ModelParts(nDepth))
                            Dim lstComments As New List(Of XComment)
                            lstComments.AddRange(oExistingChild.Nodes.OfType(Of XComment))
                            If oValue.ReportingStructure.ModelParts.Length > nDepth + 1 Then
                                'must find nested parent
                                lstComments.AddRange(oExistingChild.Elements(oValue.ReportingStructure.ModelParts(nDepth + 1)).Nodes.OfType(Of XComment))
                            End If

                            For Each oComment In lstComments

                                bFound = True

                                ' An existing element is reused when one of its comments, or one
                                ' of its matching child's comments, equals the value's group ID,
                                ' the group's ParentID or the parent group's ParentID.
                                If oComment.Value = oValue.GroupID OrElse
                                (IsNotEmpty(oValue.Group.ParentID) AndAlso oComment.Value = oValue.Group.ParentID) OrElse
                                (oValue.Group.Parent IsNot Nothing AndAlso IsNotEmpty(oValue.Group.Parent.GroupID) AndAlso oComment.Value = oValue.Group.Parent.ParentID) Then
                                    XSubGroup = oExistingChild
                                    bAppended = True

                                End If

                            Next
                        Next

                        ' If no existing element matched, a new sibling is added, so each group
                        ' gets its own repeated element.
                        If Not bAppended Then
                            If MakeInt(oValue.ReportingStructure.ModelPaths.Count) > nDepth AndAlso oValue.ReportingStructure.ModelPaths(nDepth).Cardinality > 1 Then
                                XSubGroup = New XElement(oValue.ReportingStructure.ModelParts(nDepth))
                                Parent.Add(XSubGroup)
                            ElseIf bFound Then
                                XSubGroup = New XElement(oValue.ReportingStructure.ModelParts(nDepth))
                                Parent.Elements(oValue.ReportingStructure.ModelParts(nDepth))(0).Add(XSubGroup)
                            Else
                                XSubGroup = Parent.Elements(oValue.ReportingStructure.ModelParts(nDepth))(0)
                            End If


                        End If
                    Else
                        XSubGroup = Parent.Elements(oValue.ReportingStructure.ModelParts(nDepth))(0)


                    End If
                Else

                    ' The first value reaching this level under Parent creates its element.
                    XSubGroup = New XElement(oValue.ReportingStructure.ModelParts(nDepth))
                    Parent.Add(XSubGroup)

                End If
                AddValueToHeader(XSubGroup, oValue, nDepth + 1)
            End If
            Return Parent
        End Function

    End Class

    ''' <summary>
    ''' Wraps one TX value row. It resolves its plan part, file, group and reporting structure, and
    ''' AddValueToHeader takes the leaf name and text from it.
    ''' </summary>
    <TableID("Q7")>
    Public Class clFEINValue
        Inherits clRowObjectsBase

        Public Sub New()
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData, Optional oFile As clFEINFile = Nothing)
            MyBase.New(DataBlock, oRow)
            oMeldung = oFile
        End Sub

        Private oPlanPart As clPlanPart
        Public ReadOnly Property PlanPart As clPlanPart
            Get
                If oPlanPart IsNot Nothing Then
                    Return oPlanPart
                End If

                oPlanPart = New clPlanPart(DataBlock, DataBlock.QueryRow(New clRowIdentifier(PostenID, PostenOwner, PP.Table), False))
                Return oPlanPart
            End Get
        End Property

        Private oMeldung As clFEINFile
        Public ReadOnly Property Meldung As clFEINFile
            Get
                If oMeldung IsNot Nothing Then
                    Return oMeldung
                Else

                    oMeldung = New clFEINFile(DataBlock, DataBlock.QueryRow(New clRowIdentifier(MeldungID, Owner, "Q0"), False))
                    Return oMeldung
                End If

            End Get
        End Property

        Private oPlanPartStructure As clFEINReportingStructure
        ''' <summary>
        ''' Resolved once per instance, or from the shared cache. It requires an account on the plan
        ''' part, an MA row for that account and a non-empty header period, and each missing piece
        ''' throws ArgumentException with its own message.
        ''' </summary>
        Public ReadOnly Property ReportingStructure As clFEINReportingStructure
            Get


                If oPlanPartStructure IsNot Nothing Then
                    Return oPlanPartStructure
                Else

                    ' A cache hit returns the shared object without storing it in
                    ' oPlanPartStructure, so later reads check the shared cache again.
                    If Not CacheReportingStructure Is Nothing Then
                        If CacheReportingStructure.ContainsKey(New System.Tuple(Of Integer, String)(PlanPart.CurrAcct.Value, Meldung.Kopf.Period)) Then
                            Return CacheReportingStructure(New System.Tuple(Of Integer, String)(PlanPart.CurrAcct.Value, Meldung.Kopf.Period))
                        End If
                    Else
                        CacheReportingStructure = New Dictionary(Of Tuple(Of Integer, String), clFEINReportingStructure)
                    End If
                    Dim oSelect As New clSQLQueryNew(MA.Table)
                    If Not PlanPart.CurrAcct.HasValue Then
                        Throw New ArgumentException(_TF("Für den Posten '{0}' ist keine Kontonummer in der Definition hinterlegt", PlanPart.ID))
                    End If

                    oSelect.Where.AddSimplePart(Fields.MA_Q1808, PlanPart.CurrAcct.Value)

                    If oSelect.GetFirstRowData(DataBlock) Is Nothing Then
                        Throw New ArgumentException(_TF("Für das Konto '{0}' ist kein gültiger MeldungsAufbau-Datensatz hinterlegt.", PlanPart.CurrAcct.Value))
                    End If

                    If IsEmpty(Meldung.Kopf.Period) Then
                        Throw New ArgumentException(_TF("Für den Meldungskopf '{0}' ist keine gültige Periode hinterlegt", Meldung.Kopf.Key))
                    End If

                    ' The period narrows the account's MA rows to those whose MA_Q1811 equals the
                    ' header period.
                    oSelect.Where.AddSimplePart(Fields.MA_Q1811, Meldung.Kopf.Period)

                    If oSelect.GetFirstRowData(DataBlock) Is Nothing Then
                        Throw New ArgumentException(_TF("Es wurde kein Meldungsaufbau-Datensatz für die Periode {0} für das Konto '{1}' gefunden.", Meldung.Kopf.Period, PlanPart.CurrAcct.Value))
                    End If

                    oPlanPartStructure = New clFEINReportingStructure(DataBlock, oSelect.GetFirstRowData(DataBlock))

                    ' The key is the same (account, period) tuple used in the lookup above.
                    CacheReportingStructure.Add(New Tuple(Of Integer, String)(PlanPart.CurrAcct.Value, Meldung.Kopf.Period), oPlanPartStructure)

                    Return oPlanPartStructure
                End If

            End Get
        End Property

        ''' <summary>
        ''' The leaf element name is the plan part type with surrounding spaces removed.
        ''' </summary>
        Public ReadOnly Property Field As String
            Get

                Return PlanPart.Type.Trim(" "c)
            End Get
        End Property

        Private moGroup As clFeinValueGroup
        ''' <summary>
        ''' Loaded once from the DG table by GroupID. The group receives this value's file, so its
        ''' own values and parents resolve against the same report.
        ''' </summary>
        Public ReadOnly Property Group As clFeinValueGroup
            Get
                If moGroup IsNot Nothing Then
                    Return moGroup
                End If

                moGroup = New clFeinValueGroup(DataBlock, DataBlock.QueryRow(New clRowIdentifier(GroupID, eAgentur.xtbl.DG.Table), False), Meldung)
                Return moGroup

            End Get
        End Property

        <FieldID(Fields.TX_Q76P1)>
        Public Property PostenID As String

        <FieldID(Fields.TX_Q73P1)>
        Public Property PostenOwner As String

        <FieldID(Fields.TX_Q76Q0)>
        Public Property MeldungID As String

        <FieldID(Fields.TX_Q7800)>
        Public Property Value As String

        <FieldID(Fields.TX_Q76Q8)>
        Public Property GroupID As String

        ''' <summary>
        ''' Key of the pairs in clFEINFile.Values: the group ID and group a pair was opened with,
        ''' plus its declaration.
        ''' </summary>
        Public Class clFEINValueIdentifier


            Public Sub New(strGroupID As String, strDeclaration As String, oParent As clFeinValueGroup)
                GroupID = strGroupID
                Declaration = strDeclaration
                Parent = oParent
            End Sub
            Public GroupID As String
            Public Declaration As String
            Public Parent As clFeinValueGroup
        End Class

    End Class

    ''' <summary>
    ''' Wraps a value group row. Groups form a tree through ParentID, and ComputeValue and
    ''' AddValueToHeader use that tree to decide which values share an XML element.
    ''' </summary>
    <TableID("Q8")>
    Public Class clFeinValueGroup
        Inherits clRowObjectsBase


        Public Sub New(DataBlock As clDataBlock, oRow As clRowData, Optional oFile As clFEINFile = Nothing)
            MyBase.New(DataBlock, oRow)
            oMeldung = oFile
        End Sub

        Private mValues As List(Of clFEINValue)
        ''' <summary>
        ''' Loaded once: every TX row whose group field equals this group's key.
        ''' </summary>
        Public ReadOnly Property Values As List(Of clFEINValue)
            Get
                If mValues IsNot Nothing Then
                    Return mValues
                End If

                mValues = New List(Of clFEINValue)
                Dim oSelect = New clSQLQueryNew(TX.Table)
                oSelect.Where.AddSimplePart(Fields.TX_Q76Q8, Key)
                For Each rdGroup In oSelect.GetRowDataList(DataBlock)
                    mValues.Add(New clFEINValue(DataBlock, rdGroup, oMeldung))
                Next

                Return mValues
            End Get
        End Property

        Private moParent As clFeinValueGroup
        ''' <summary>
        ''' Nothing when ParentID is Nothing. Otherwise the parent is loaded once, with the same
        ''' file.
        ''' </summary>
        Public ReadOnly Property Parent As clFeinValueGroup
            Get
                If moParent IsNot Nothing Then
                    Return moParent
                End If

                If ParentID Is Nothing Then
                    Return Nothing
                Else
                    moParent = New clFeinValueGroup(DataBlock, DataBlock.QueryRow(New clRowIdentifier(ParentID, eAgentur.xtbl.DG.Table), False), oMeldung)

                    Return moParent
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows Parent up to the topmost group. Example: in a chain A, then B, then C,
        ''' C.GetGrandParent returns A. A group without a parent returns itself.
        ''' </summary>
        Public Function GetGrandParent() As clFeinValueGroup
            If Parent IsNot Nothing Then
                Return Parent.GetGrandParent
            End If
            Return Me
        End Function

        <FieldID(Fields.DG_Q86Q8)>
        Public Property ParentID As String

        <FieldID(Fields.DG_Q8801)>
        Public Property ReferenceID As String

        <FieldID(Fields.DG_Q8800)>
        Public Property GroupID As String

        Private oMeldung As clFEINFile


    End Class

    ''' <summary>
    ''' Wraps one MA row produced by the format import. DataModel gives the element nesting, Path
    ''' the readable names with cardinalities, and IstKto the account that links plan parts to it.
    ''' </summary>
    <TableID("Q1")>
    Public Class clFEINReportingStructure
        Inherits clRowObjectsBase

        Public Sub New()
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        <FieldID(Fields.MA_Q1801)>
        Public Property DataModel As String

        <FieldID(Fields.MA_Q1808)>
        Public Property IstKto As Integer

        <FieldID(Fields.MA_Q1814)>
        Public Property Path As String

        <FieldID(Fields.MA_Q1810)>
        Public Property Format As String

        <FieldID(Fields.MA_Q1803)>
        Public Property Pflichtangabe As Boolean

        <FieldID(Fields.MA_Q1813)>
        Public Property Tag As String

        <FieldID(Fields.MA_Q16P5)>
        Public Property Postentyp As String

        <FieldID(Fields.MA_Q1812)>
        Public Property DataType As Integer

        <FieldID(Fields.MA_Q1809)>
        Public Property Description As String

        <FieldID(Fields.MA_Q16Q2)>
        Public Property Typ As String

        <FieldID(Fields.MA_Q1811)>
        Public Property Period As String

        <FieldID(Fields.MA_Q1800)>
        Public Property Keyword As String


        Private oModelParts As String()
        ''' <summary>
        ''' Example: "ABC/X/Y" gives {"ABC","X","Y"}. Empty segments are dropped, so a leading slash
        ''' does not shift the levels.
        ''' </summary>
        Public ReadOnly Property ModelParts As String()
            Get
                If oModelParts IsNot Nothing Then
                    Return oModelParts
                End If

                oModelParts = DataModel.Split("/"c, StringSplitOptions.RemoveEmptyEntries)
                Return oModelParts
            End Get
        End Property

        Private oModelPaths As List(Of ModelPartWithCardinality)
        ''' <summary>
        ''' Built once from Path. Each "]/"-separated segment yields a readable name and a
        ''' cardinality, and it is paired with the model part at the same index or, past the last
        ''' part, with the declaration.
        ''' </summary>
        Public ReadOnly Property ModelPaths As List(Of ModelPartWithCardinality)
            Get
                If oModelPaths IsNot Nothing Then
                    Return oModelPaths
                Else

                    Dim oParts = Path.Split(New String() {"]/"}, StringSplitOptions.RemoveEmptyEntries)

                    oModelPaths = New List(Of ModelPartWithCardinality)

                    For i As Integer = 0 To oParts.Length - 1


                        ' Example: "Grp[1" gives name "Grp" with cardinality 1, and "Feld[3]"
                        ' gives "Feld" with 3. A segment without brackets keeps the default
                        ' cardinality 1.
                        Dim oIteration = oParts(i).Split({"["c, "]"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim nCardinality As Integer = 1
                        If oIteration.Length > 1 Then
                            nCardinality = MakeInt(oIteration(1))

                        End If


                        If ModelParts.Length > i Then
                            oModelPaths.Add(New ModelPartWithCardinality(MakeText(oIteration(0)), ModelParts(i), nCardinality))
                        Else
                            oModelPaths.Add(New ModelPartWithCardinality(MakeText(oIteration(0)), Declaration, nCardinality))
                        End If
                    Next

                    Return oModelPaths
                End If
            End Get
        End Property
        Public Class ModelPartWithCardinality
            Public Sub New()
            End Sub

            Public Sub New(strPart As String, strModel As String, nCardinality As Integer)
                Part = strPart
                Model = strModel
                Me.Cardinality = nCardinality
            End Sub

            Public Part As String
            Public Model As String
            Public Cardinality As Integer
        End Class

        Private oDeclaration As String
        ''' <summary>
        ''' Cached only once non-empty. It is the first model part, for example "ABC" from
        ''' "ABC/X/Y".
        ''' </summary>
        Public ReadOnly Property Declaration As String
            Get
                If Not IsEmpty(oDeclaration) Then
                    Return oDeclaration
                Else
                    oDeclaration = ModelParts(0).Trim(" "c)
                    Return oDeclaration

                End If
            End Get
        End Property

        ''' <summary>
        ''' A depth outside ModelPaths falls back to 1, meaning a single occurrence.
        ''' </summary>
        Public Function Cardinality(nDepth As Integer) As Integer
            Try
                Return ModelPaths(nDepth).Cardinality
            Catch ex As Exception
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' True when any path segment has a bracketed number above 1. Any parsing error, such as a
        ''' segment without a bracketed number, makes the result False.
        ''' </summary>
        Public ReadOnly Property HasAmbigousParents As Boolean
            Get
                Try
                    Dim oModelPaths = Path.Split(New String() {"]/"}, StringSplitOptions.RemoveEmptyEntries)
                    For Each oIteration In From strPart In oModelPaths Select strPart.Split({"["c, "]"c}, StringSplitOptions.RemoveEmptyEntries)
                        If MakeInt(oIteration(1)) > 1 Then
                            Return True
                        End If
                    Next

                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Reads the given field of this row and replaces the known $-variables, one per loop pass,
        ''' until none of the listed markers is left. The "$VZ" forms become the year of the
        ''' period's first date, and the others become fixed words or nothing.
        ''' </summary>
        Public Function ReplaceVariableInText(strFieldId As String) As String
            Dim oPath As String = Row.FieldData(strFieldId).ValueString
            Dim TermCalc = New clCalcTerms(Period)

            While oPath.ContainsAnyOf({"$VZ", "${", "$#", "$index", "$Person", "$Beteiligter", "($Laufende"})

                If oPath.Contains("$VZ$") Then
                    oPath = oPath.Replace("$VZ$", MakeText(TermCalc.FirstDate.Year))

                ElseIf oPath.Contains("$VZ") Then
                    ' Handles forms such as "$VZ-1$": the text between "$VZ" and the next "$" is
                    ' found and the whole token is replaced by the year. Example: "A $VZ-1$" with
                    ' a 2023 period gives "A 2023".
                    Dim nStart As Integer = oPath.IndexOf("$VZ") + 3
                    Dim nLen As Integer = oPath.Length - 1 - nStart

                    Dim strDifPart = oPath.Substring(nStart, nLen)
                    Dim strReplace = (strDifPart.Split("$", StringSplitOptions.None))(0)
                    oPath = oPath.Replace(String.Format("$VZ{0}$", strReplace), MakeText(TermCalc.FirstDate.Year))

                ElseIf oPath.Contains("Nr. $Beteiligter.Wert$") Then
                    oPath = oPath.Replace("Nr. $Beteiligter.Wert$", "")


                ElseIf oPath.Contains("${vordrucknr}.") Then
                    oPath = oPath.Replace("${vordrucknr}.", "Vordruck")


                ElseIf oPath.Contains("$Person.Wert$") Then
                    oPath = oPath.Replace("$Person.Wert$", "Person")


                ElseIf oPath.Contains("$#/L/Tierhalt_JE/Jahreserz/Zukauf$") Then
                    oPath = oPath.Replace("$#/L/Tierhalt_JE/Jahreserz/Zukauf$", "Zukauf")


                ElseIf oPath.Contains("$index$") Then
                    oPath = oPath.Replace("$index$", "index")

                ElseIf oPath.Contains("$#/L/Tierhalt_JE/Jahreserz/Pens_Tierh$") Then
                    oPath = oPath.Replace("$#/L/Tierhalt_JE/Jahreserz/Pens_Tierh$", "Tierhaltung")

                ElseIf oPath.Contains("$#/Zins/Betr$") Then
                    oPath = oPath.Replace("$#/Zins/Betr$. ", "")

                ElseIf oPath.Contains("$#/SO/Priv_VA_G/Grdst/Einz$. ") Then
                    oPath = oPath.Replace("$#/SO/Priv_VA_G/Grdst/Einz$. ", "")

                ElseIf oPath.Contains("($Laufende_Nummer_Betrieb.Wert$)") Then
                    oPath = oPath.Replace("($Laufende_Nummer_Betrieb.Wert$)", "")

                ElseIf oPath.Contains("$#/V/Anteil_Ek/GG$. Grundstücksgemeinschaft") Then
                    oPath = oPath.Replace("$#/V/Anteil_Ek/GG$. Grundstücksgemeinschaft", "Grundstücksgemeinschaft")

                ElseIf oPath.Contains("$#/SO/Leist/Leist_virt_Waehr/Einz_virt_Waehr$.") Then
                    oPath = oPath.Replace("$#/SO/Leist/Leist_virt_Waehr/Einz_virt_Waehr$.", "Einzahlung virtuelle Währung")

                ElseIf oPath.Contains("$#/V_Sonstige/Anteil_Ek/GG$. Grundstücksgemeinschaft") Then
                    oPath = oPath.Replace("$#/V_Sonstige/Anteil_Ek/GG$. Grundstücksgemeinschaft", "Grundstücksgemeinschaft")

                ElseIf oPath.Contains("$#/V_Sonstige/And_Vermiet/Unbeb_Grdst$.") Then
                    oPath = oPath.Replace("$#/V_Sonstige/And_Vermiet/Unbeb_Grdst$.", "Unbebaute Grundstücke")

                ElseIf oPath.Contains("$#/V_Sonstige/And_Vermiet/Sachinbegr$.") Then
                    oPath = oPath.Replace("$#/V_Sonstige/And_Vermiet/Sachinbegr$.", "Sachinbegriff")

                ElseIf oPath.Contains("$#/V_Sonstige/And_Vermiet/And_Unbewegl$.") Then
                    oPath = oPath.Replace("$#/V_Sonstige/And_Vermiet/And_Unbewegl$.", "And. unbewegl.")

                ElseIf oPath.Contains("$#/V_Sonstige/And_Vermiet/Rechte$.") Then
                    oPath = oPath.Replace("$#/V_Sonstige/And_Vermiet/Rechte$.", "Rechte")

                Else

                    ' A marker with no rule shows an error and leaves the loop, returning the text
                    ' replaced so far rather than looping forever.
                    ShowError(_TF("Die Variable {0} konnte nicht ersetzt werden", oPath))
                    Exit While

                End If

            End While

            Return oPath
        End Function

    End Class

    ''' <summary>
    ''' Wraps an organisation row, whose table ID is taken from the row it was built with, and loads
    ''' its address once on first use.
    ''' </summary>
    Public Class clFEINOrganisation
        Inherits clRowObjectsBase

        Public Sub New()
            moAddress = Nothing
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
            moAddress = Nothing
            mstrTableID = oRow.TableID
        End Sub

        ''' <summary>
        ''' Falls back to the row's table when no ID was captured, and throws when neither source
        ''' has one.
        ''' </summary>
        Public Overrides ReadOnly Property TableID As String
            Get
                If String.IsNullOrEmpty(mstrTableID) AndAlso Row IsNot Nothing Then
                    mstrTableID = Row.Table.TableID
                End If

                If String.IsNullOrEmpty(mstrTableID) Then
                    Throw New MimevelException("clPlan Error")
                End If

                Return mstrTableID
            End Get
        End Property

        Private moAddress As clAddress

        Private mstrTableID As String

        <FieldIDs("2A6B0", "216B0")>
        Public Property AddressID As String

        <FieldIDs("2A800", "21003")>
        <Obsolete("Use Address.Firma instead")>
        Public Property Name As String

        ''' <summary>
        ''' Loaded once from AddressID. GetFiles reads the company name and field B0602 through it.
        ''' </summary>
        Public ReadOnly Property Address As clAddress
            Get
                If moAddress IsNot Nothing Then
                    Return moAddress
                Else
                    moAddress = New clAddress(DataBlock, AddressID)
                    Return moAddress
                End If

            End Get
        End Property

    End Class

#End Region

#Region "FormatTable"

    ''' <summary>
    ''' Turns one SpreadsheetML worksheet Table into a DataTable named after the worksheet. FillRows
    ''' and FillPath read it by column name or by index.
    ''' </summary>
    Friend Class FormatTable
        Public Const NS As String = "ss"

        Private WorkSheet As Xml.XmlNode
        Private Table As Xml.XmlNode
        Public DataTable As DataTable

        Public Sub New(oSheet As Xml.XmlNode, oTable As Xml.XmlNode)
            WorkSheet = oSheet
            Table = oTable
            ' The worksheet's ss:Name becomes the table name, which decides whether the sheet is
            ' treated as "- Felder" or "- Texte".
            DataTable = New DataTable(GetTableName, NS)

            FillDataTable()
        End Sub

        Private Function GetTableName() As String
            For Each oAttribute As Xml.XmlAttribute In WorkSheet.Attributes
                If oAttribute.Name = String.Format("{0}:Name", NS) Then
                    Return oAttribute.Value
                End If

            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Column and Row children are handled in document order. A data row is added only when at
        ''' least one cell produced a value.
        ''' </summary>
        Private Sub FillDataTable()
            For Each oRowNode As Xml.XmlNode In Table.ChildNodes
                If oRowNode.Name = "Column" Then
                    ' "Texte" sheets get positional columns named "Column0", "Column1" and so on
                    ' from their Column definitions, which is why FillPath reads them by index.
                    If DataTable.TableName.Contains("Texte") Then
                        DataTable.Columns.Add(String.Format("Column{0}", DataTable.Columns.Count), GetType(System.String))
                    End If

                Else
                    Dim count As Integer = 0
                    Dim dr As DataRow = Nothing

                    For Each ochildNode As Xml.XmlNode In oRowNode.ChildNodes
                        ' A header cell adds a column. Any other cell goes to FillRow, which is
                        ' ignored until some column exists.
                        If AddColumn(ochildNode) = False Then
                            FillRow(dr, ochildNode, count)
                        End If

                    Next

                    If dr IsNot Nothing Then
                        DataTable.Rows.Add(dr)
                    End If


                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns True once a cell with a "tableHeader" attribute value and an ss:Data child has
        ''' added a column named by that text.
        ''' </summary>
        Private Function AddColumn(oCell As Xml.XmlNode) As Boolean
            For Each oAttri As Xml.XmlAttribute In oCell.Attributes
                If oAttri.Value = "tableHeader" Then
                    For Each oData As Xml.XmlNode In oCell.ChildNodes
                        If oData.Name = String.Format("{0}:Data", NS) Then
                            DataTable.Columns.Add(New DataColumn(oData.InnerText, GetType(System.String)))

                            Return True
                        End If

                    Next

                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The row is created on the first data cell. nCount advances only for cells that contain
        ''' ss:Data, so each value goes into the next position in order.
        ''' </summary>
        Private Sub FillRow(ByRef drFormat As DataRow, oCell As Xml.XmlNode, ByRef nCount As Integer)
            If DataTable.Columns.Count > 0 Then
                If drFormat Is Nothing Then
                    drFormat = DataTable.NewRow()
                End If
                For Each oData As Xml.XmlNode In oCell.ChildNodes
                    If oData.Name = String.Format("{0}:Data", NS) Then
                        drFormat(nCount) = oData.InnerText
                        nCount += 1
                    End If
                Next
            End If

        End Sub

    End Class

#End Region

End Class
