' Serializes a print job's settings to XML and rebuilds a job from that XML. It also loads the
' report's localized archive texts and maintains the shared list of output targets: export
' formats, dispatch modes and installed printers. ToXmlDocument writes the job's values plus a
' ReportRunContext list of row identifiers. FromXml creates a job for the stored ReportID, and
' InitFromXml first loads those rows into the data block, then copies each simple element onto the
' property of the same name by reflection. GetPrintersData builds the shared PrintersData list
' once under a lock, and ReloadPrinters clears and rebuilds it, then refreshes both printer
' combos.
Option Strict On
Option Explicit On

Imports System.Drawing.Printing
Imports System.IdentityModel.Tokens.Jwt
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Serialization
Imports eAgentur.Core
Imports eAgentur.Proxies
Imports eAgentur.Selectors
Imports Microsoft.VisualBasic.ApplicationServices


Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier
#Region "clDataBlock in der clSessionInfo"
#Region "Service Worker"
#End Region
#End Region
#Region "Konstanten"
#End Region

#Region "Properties serialized in printjob-Xml"

    Private Function ToXmlDocument() As XDocument
        ' One identifier per table id or alias; AddOrSet lets a later row for the same key replace
        ' an earlier one.
        Dim witems As New Dictionary(Of String, clRowIdentifier)
        For Each kvp As KeyValuePair(Of mdFieldmap.TableMap.Entry, clRowData) In DataBlock.Rows
            If mdTools.IsValidIdentifier(Me.Identifier) Then
                witems.AddOrSet(clAlias.GetTableIdOrAliasFromTable(kvp.Key), kvp.Value.Identifier)
            End If
        Next
        ' The archive row is added under its own table id, so it is written into ReportRunContext
        ' and reloaded with the other rows.
        If Me.Archive IsNot Nothing Then
            witems.AddOrSet(Archive.Identifier.TableID, New clRowIdentifier(Archive.ID, Archive.Identifier.Owner, Archive.Identifier.TableID))
        End If

        Dim doc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
        ' Missing identifiers are written as empty elements via GetSerializedIdentifier. A missing
        ' archive passes Nothing as content, which XElement ignores, so no Archive element
        ' appears. TargetOwner falls back to the database UID when there is no recipient.
        doc.Add(New XElement("printjob",
                             New XElement("ReportID", Me.ReportData.Key),
                             New XElement("ReportName", Me.ReportData.Name),
                             New XElement("Output", Me.Output),
                             New XElement("Recipient", GetSerializedIdentifier(Recipient)),
                             New XElement("TargetOwner", If(Recipient IsNot Nothing, Recipient.Owner, Settings.DBProps.UID.StringValue)),
                             New XElement("RecipientPerson", GetSerializedIdentifier(RecipientPerson)),
                             New XElement("RecipientAddress", GetSerializedIdentifier(RecipientAddress)),
                             New XElement("Language", Me.Language),
                             New XElement("DefaultLanguage", Me.DefaultLanguage),
                             New XElement("Locale", Me.Locale),
                             New XElement("LetterRecipientAddress", GetSerializedIdentifier(LetterRecipientAddress)),
                             New XElement("RecipientSource", GetSerializedIdentifier(RecipientSource)),
                             New XElement("WithBelegNo", Me.WithBelegNo),
                             New XElement("ShowFile", Me.ShowFile),
                             New XElement("UploadFile", Me.UploadFile),
                             New XElement("Suffix", Me.Suffix),
                             New XElement("ArchiveReport", Me.ArchiveReport),
                             New XElement("EmailRecipientTO", Me.EmailRecipientTO),
                             New XElement("EmailRecipientCC", Me.EmailRecipientCC),
                             New XElement("EmailRecipientBCC", Me.EmailRecipientBCC),
                             New XElement("EmailFrom", Me.EmailFrom),
                             New XElement("PrintBarcode", Me.PrintBarcode),
                             New XElement("FirstPages", Me.FirstPages),
                             New XElement("ExportFileName", Me.ExportFileName),
                             New XElement("ReportStationaryID", Me.ReportStationaryID),
                             New XElement("AllowDistributionLockOverride", Me.AllowDistributionLockOverride),
                             If(Archive Is Nothing, Nothing, New XElement("Archive",
                                                                          New XElement("DMSTyp", Archive.PrimaryFile.DMSType),
                                                                          New XElement("Subject", Archive.Subject),
                                                                          New XElement("EventType", Archive.EventType),
                                                                          New XElement("Description", Archive.Description),
                                                                          New XElement("WebPublic", Archive.WebPublic),
                                                                          New XElement("EndDate", Archive.EndDate))),
                             New XElement("ReportRunContext", (From rid In witems.Values Where (Not rid.IsEmpty) Select New XElement("UniqueID", rid.Serialize))),
                             New XElement("Sender", GetSerializedIdentifier(Sender)),
                             New XElement("LetterReason", Me.LetterReason),
                             New XElement("RecipientCountry", Me.RecipientCountry),
                             New XElement("PageCount", Me.PageCount)))
        Return doc
    End Function

    ''' <summary>
    ''' An empty string yields an empty document, so the ReportID lookup in the overload below gives
    ''' Nothing; malformed XML makes XDocument.Parse throw to the caller.
    ''' </summary>
    Public Shared Function FromXml(ByVal oDataBlock As clDataBlock, ByVal strPrintJobXml As String) As clPrintJob
        Dim doc As XDocument
        If mdTools.IsEmpty(strPrintJobXml) Then
            doc = New XDocument
        Else
            doc = XDocument.Parse(strPrintJobXml)
        End If
        Return FromXml(oDataBlock, doc)
    End Function

    Public Shared Function FromXml(ByVal oDataBlock As clDataBlock, ByVal oPrintJobXmlDoc As XDocument) As clPrintJob
        ' The descendant axes find ReportID wherever printjob sits, not only at the root.
        Dim reportKey = oPrintJobXmlDoc...<printjob>...<ReportID>.Value
        ' The job is bound to the report row in the RE table before any other stored value is
        ' applied.
        Dim pj = New clPrintJob(oDataBlock, New clRowIdentifier(reportKey, xtbl.RE.Table))
        pj.InitFromXml(oPrintJobXmlDoc)
        Return pj
    End Function

    Friend Sub InitFromXml(ByVal oPrintJobXmlDoc As XDocument)
        Me.AllowDistributionLockOverride = mdTypes.MakeBool(oPrintJobXmlDoc.<AllowDistributionLockOverride>.Value)

        Try
            ' Every printjob element in the document; the loops below work on their descendants
            ' and child nodes.
            Dim localPrintJobXml = oPrintJobXmlDoc.Descendants("printjob")

            ' First force all records into the workblocks 
            ' since the other properties refer to them
            For Each uId In localPrintJobXml.Descendants("ReportRunContext").Descendants("UniqueID")
                Dim rid = clRowIdentifier.DeSerialize(uId.Value)
                If Not rid.IsEmpty Then
                    Me.DataBlock.GetRow(rid, False, False)
                End If
            Next

            ' Only element children are applied; UploadFile is skipped, so that flag keeps the
            ' value the job already had and is never restored from XML.
            For Each nxnode As XElement In localPrintJobXml.Nodes.OfType(Of XElement)
                If nxnode.Name <> "UploadFile" Then
                    SetXmlValueToObject(Me, nxnode)
                End If
            Next

        Catch ex As Exception
            LogException("clPrintJob.InitFromXml ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Setzt die gleichnamige beschreibbare Eigenschaft von oTarget auf den Text des Elements, wenn sie
    ''' Text, Zahl, Datum, Wahrheitswert oder Enum ist. Elemente mit Kindern (Archiv, Kontext) und andere
    ''' Typen bleiben unberührt.
    ''' </summary>
    Private Shared Sub SetXmlValueToObject(ByVal oTarget As Object, ByVal oElement As XElement)
        ' Matching is by exact element name and includes non-public instance properties.
        Dim oProp = oTarget.GetType().GetProperty(oElement.Name.LocalName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Archive and ReportRunContext have child elements and are skipped here; unknown or
        ' read-only names are ignored.
        If oProp Is Nothing OrElse Not oProp.CanWrite OrElse oElement.HasElements Then Exit Sub
        ' Nullable properties are handled as their underlying type, so an Integer? is converted
        ' like an Integer.
        Dim tType = If(Nullable.GetUnderlyingType(oProp.PropertyType), oProp.PropertyType)
        If tType.IsEnum Then
            oProp.SetValue(oTarget, [Enum].Parse(tType, oElement.Value))
        ElseIf tType Is GetType(String) OrElse tType.IsPrimitive OrElse tType Is GetType(Date) OrElse tType Is GetType(Decimal) Then
            ' Invariant culture matches how XElement wrote the value, e.g. "true" becomes True.
            ' Empty text for a non-string type yields Nothing instead of a conversion attempt.
            oProp.SetValue(oTarget, If(oElement.Value = "" AndAlso tType IsNot GetType(String), Nothing, Convert.ChangeType(oElement.Value, tType, Globalization.CultureInfo.InvariantCulture)))
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string for a missing address, so the XML element exists but is empty.
    ''' </summary>
    Private Function GetSerializedIdentifier(ByVal oAddress As clAddress) As Object
        If oAddress Is Nothing Then
            Return ""
        Else
            Return GetSerializedIdentifier(oAddress.Identifier)
        End If
    End Function

    ''' <summary>
    ''' Both a Nothing and an empty identifier serialize to an empty string, which InitFromXml later
    ''' reads back as an empty element.
    ''' </summary>
    Private Function GetSerializedIdentifier(ByVal rid As clRowIdentifier) As Object
        If rid Is Nothing OrElse rid.IsEmpty Then
            Return ""
        Else
            Return rid.Serialize
        End If
    End Function
#End Region

    Private Sub Initi18nData()

        ' Runs once per job instance; the flag is set after the load, even when an exception was
        ' logged, so a failed load is not retried.
        If Not mbi18nSetupFinished Then
            Try

                ' Exit Sub here leaves before the flag is set, so a later call retries once the
                ' report key is available.
                If Me.ReportData Is Nothing OrElse IsEmpty(ReportData.Key) Then
                    Exit Sub
                End If

                Dim stmt As New clSQLQueryNew(xtbl.IN.Table, enSqlFlags.None)
                ' The LIKE pattern selects every IN row whose ID starts with "report|<key>|".
                stmt.Where.AddSimplePart(xtbl.IN.ID, "report|" & Me.ReportData.Key & "|%", enClause_Operator.Clause_Like)
                ' The result is cached under the SQL text and tied to the IN table id; the query
                ' only runs when no cache entry exists.
                Dim listI18n As List(Of clRowData) = SessionInfo.Cache.GetCacheEntryOrCreate(Of List(Of clRowData))(stmt.GetSQL(),
                                                                                                            {xtbl.IN.TableID},
                                                                                                            Function() DataBlock.GetDataEngine.GetListNew(stmt).Rows)

                For Each ird As clRowData In listI18n
                    ' Rows without a language are ignored, since the dictionaries below are keyed
                    ' by language.
                    If Not ird.FieldData(xtbl.IN.Language, Nothing).Empty Then
                        ' Strips the prefix and keeps the next five characters as the text kind;
                        ' e.g. "report|R1|ABCDEfoo" gives "ABCDE".
                        Dim strTst As String = ird.Key.Replace("report|" & Me.ReportData.Key & "|", "").Substring(0, 5)
                        Select Case strTst
                            Case xtbl.RE.ArchivSubject
                                ' A later row with the same language overwrites the earlier text.
                                mColi18nArchivSubject(ird.FieldData(xtbl.IN.Language, Nothing).ValueString) = ird.FieldData(xtbl.IN.Text, Nothing).ValueString
                            Case xtbl.RE.ArchivEMailSubject
                                mColi18nArchivEmailSubject(ird.FieldData(xtbl.IN.Language, Nothing).ValueString) = ird.FieldData(xtbl.IN.Text, Nothing).ValueString
                            Case xtbl.RE.ArchivEMailBody
                                mColi18nArchivEMailBody(ird.FieldData(xtbl.IN.Language, Nothing).ValueString) = ird.FieldData(xtbl.IN.Text, Nothing).ValueString
                            Case Else
                                'Nix Machen
                        End Select
                    End If
                Next

            Catch ex As Exception
                LogException("clPrintJob:Initi18nData", ex)
            End Try

            mbi18nSetupFinished = True
        End If

    End Sub

    Private Shared Function GetWunschversandDruckerSpecFromOutput(strOutput As String, strSettingValue As String) As String
        ' Searches for the printer prefix after the leading WunschversandExport part. Given
        ' WunschversandExport & "x" & PrinterPrefix & "P1", this returns PrinterPrefix & "P1";
        ' without a prefix, the setting value is used instead.
        Dim i As Integer = strOutput.IndexOf(PrinterPrefix, WunschversandExport.Length)
        If (i > -1) Then
            strOutput = strOutput.Substring(i)
        Else
            strOutput = strSettingValue
        End If
        Return strOutput
    End Function

    Public Shared Sub ReloadPrinters()
        ' Monitor locks are reentrant, so the nested SyncLock in GetPrintersData on the same
        ' object does not block; the combos are refilled while the lock is still held.
        SyncLock PrintersData
            PrintersData.Rows.Clear()
            ' Drucker neu aufnehmen
            GetPrintersData()
            ' Drucker sollen auch im Printerflyout sein
            If ucPrinterCombo.gmoPrinterToolstripCombo IsNot Nothing Then
                ucPrinterCombo.FillCombo(Nothing, ucPrinterCombo.gmoPrinterToolstripCombo)
            End If
            ' Combo aktualisieren
            If ucPrinterCombo.gmoPrinterCombo IsNot Nothing Then
                ucPrinterCombo.FillCombo(ucPrinterCombo.gmoPrinterCombo)
            End If
        End SyncLock
    End Sub

    Public Shared Function GetPrintersData() As clDataEngine.clGetListData
        ' Static in a Shared function is one flag for the whole process, controlling the one-time
        ' removals below.
        Static init As Boolean = True
        SyncLock PrintersData
            Using mdTracer.TraceTimed("GetPrintersData", "", "")
                ' The list is built only when empty, so later calls return the existing rows until
                ' ReloadPrinters clears them.
                If PrintersData.Rows.Count = 0 Then

                    mdTracer.TraceInfo("ucPrinterCombo.GetPrintersData() start collecting printers Sleeping 300 ms")
                    Thread.Sleep(300)

                    Dim wrounds = 0
                    ' Waits at most 10 × 500 ms after the initial 300 ms for database settings,
                    ' then continues whether or not they are ready.
                    While Not Settings.DBSettingsReady AndAlso wrounds < 10
                        Thread.Sleep(500)
                        wrounds += 1
                    End While

                    Dim wadd = {PDFExport, WordExport, ExcelExport, HTMLExport, TIFFExport, UploadExport, EmailExport, OutlookExport, SelectPrinter, Standarddrucker, InboxMessage}
                    For Each witem In wadd
                        ' UploadExport is kept unless ready settings disable
                        ' EServiceUploadPrinter, and InboxMessage is dropped only when ready
                        ' settings enable UseCentralEvents; with settings not ready, both are
                        ' listed.
                        If (Not witem.Equals(UploadExport) OrElse Not Settings.DBSettingsReady OrElse Settings.DBProps.EServiceUploadPrinter.Value) AndAlso (Not witem.Equals(InboxMessage) OrElse Not Settings.DBSettingsReady OrElse Not Settings.DBProps.UseCentralEvents.Value) Then
                            PrintersData.Rows.Add(New clRowData(New clRowIdentifier(witem, Nothing, mdFieldmap.DummyTable()), _T(witem, Nothing), _T(witem, Nothing)))
                        End If
                    Next

                    ' Den Briefversand aufnehmen
                    PrintersData.Rows.Add(New clRowData(New clRowIdentifier(EBriefVersandDruck, Nothing, mdFieldmap.DummyTable()), _T(EBriefVersandDruck, Nothing), _T(EBriefVersandDruck, Nothing)))

                    ' Wunschversand als Ausgabe anzeigen
                    PrintersData.Rows.Add(New clRowData(New clRowIdentifier(WunschversandExport, Nothing, mdFieldmap.DummyTable()), _T(WunschversandExport, Nothing), _T(WunschversandExport, Nothing))) 'Print Business 1.2: Implementierung von Wunschversand

                    PrintersData.Rows.Add(New clRowData(New clRowIdentifier(Sammeldrucker, Nothing, mdFieldmap.DummyTable()), _T(Sammeldrucker, Nothing), _T(Sammeldrucker, Nothing)))


                    ' workaround für Azure . Keine Zugriff auf Drucker.
                    If Not mdGlobals.RunningInContainer Then
                        For Each sPrinters As String In PrinterSettings.InstalledPrinters
                            mdTracer.TraceInfo("Found printer " & sPrinters)
                            ' Redirected session printers carry a varying number. Index + 13 keeps
                            ' the text through " (umgeleitet ", so "HP (umgeleitet 3)" becomes "HP
                            ' (umgeleitet *)".
                            If Regex.Match(sPrinters, " \(umgeleitet [0-9]+\)").Success Then
                                Dim i As Integer = Regex.Match(sPrinters, " \(umgeleitet [0-9]+\)").Index + 13
                                sPrinters = ExtensionMethods.Left(sPrinters, i) & "*)"
                            End If

                            ' den Voranstellen um zwischen Standarddrucker und Drucker unterscheiden zu können
                            ' bei den Druckernamen mit dem normal wie angelegten Prefix arbeiten
                            PrintersData.Rows.Add(New clRowData(New clRowIdentifier(PrinterPrefix & sPrinters, Nothing, mdFieldmap.DummyTable()), _T(PrinterPrefix, Nothing) & sPrinters, _T(PrinterPrefix, Nothing) & sPrinters))
                        Next
                    End If

                End If

                ' These removals run at most once per process, on the first call where the
                ' database settings are ready.
                If init AndAlso Settings.DBSettingsReady Then

                    If String.IsNullOrEmpty(Settings.DBProps.EBriefProvider) OrElse String.IsNullOrEmpty(Settings.DBProps.EBriefProviderAccount) Then
                        ' Briefversand-Drucker nicht anbieten, wenn sie nicht konfiguriert sind
                        PrintersData.Rows.RemoveAll(Function(rd) rd.Key = EBriefVersandDruck)
                    End If

                    If Not Settings.DBProps.UseNewAddresses.Value Then
                        ' Wunschversand nicht anbieten, wenn er nicht consequent verwendet wird
                        PrintersData.Rows.RemoveAll(Function(rd) rd.Key = WunschversandExport) 'PrintBusiness 1.2: Implementierung von Wunschversand
                    End If

                    init = False
                End If


                ' The timestamp is refreshed on every call, including calls that return the
                ' existing list.
                PrintersData.Timestamp = RightNow()

                Return PrintersData
            End Using
        End SyncLock
    End Function

End Class
