Option Explicit On
Option Strict On

Imports System.Xml.Linq
Imports eAgentur.Net.Tools
Imports mimevel.crypto

Public Class clEBriefSpooler
	Inherits clBaseSpooler

	' A job status consists of a changing prefix denoting the major status, followed by a descriptive English text. To avoid parsing problems, You must use the constants below.

	Public Const c_strJobStatusPrefix10xWarteschlangeUploaded As String = "10"

	Public Const c_strJobStatusPrefix11xUserDecisionRequired As String = "11"
	Public Const c_strJobStatusPrefix20xVerarbeitungUserInteractionRequired As String = "20"
	Public Const c_strJobStatusPrefix25xVerarbeitungInProgress As String = "25"


	' Status while building the remote job
	Public Const c_strJobStatusAddingDocumentsToRemoteJob As String = "102 - Füge Dokumente in Auftrag ein"
	Public Const c_strJobStatusWaitingForPrintImmediately As String = "103 - Lokale Warteschlange Sofortdruck"
	Public Const c_strJobStatusAddedToProvider As String = "105 - Beim Briefdienstleister"

	' Initial status for each document – to be replaced by the appropriate document step status
	Public Const c_strDocumentWarning As String = "116 - Warnung aufgetreten"

	' Status set when a user has to decide whether to continue
	Public Const c_strJobStatusRemoteWaitForCommitWithWarning As String = "117 - Warnung, warte auf Freigabe"
	Public Const c_strJobStatusFreigegeben As String = "120 - Freigegeben"


	' Status while processing of a document or job at the remote provider takes place
	Public Const c_strProcessStatusDocumentProcessing As String = "125 - Dokumente werden verarbeitet"
	Public Const c_strProcessStatusDocumentProcessed As String = "126 - Dokumente verarbeitet"
	Public Const c_strDocumentProcessingPending As String = "124 - Verarbeitung anstehend"
	Public Const c_strJobStatusRemoteOK_ClearedForPrinting As String = "200 - OK, zum Druck freigegeben"
	Public Const c_strJobStatusPrinting As String = "250 - Im Druck"
	Public Const c_strJobStatusDocumentReleasedWithWarning As String = "255 - Freigegeben mit Warnung"


	' The states in which a job or document may succeed
	Public Const c_strJobStatusAnDruckereiUebertragen As String = "295 - An Druckerei übertragen"
	Public Const c_strJobStatusRemoteOK_Distributed As String = "298 - Versandt"

	' The status of the document remains but the local job is promoted
	Public Const c_strJobStatusRemoteErrors As String = "590 - Dienstleister meldet Fehler in mindestens einem Dokument"

    Public Const c_strJobStatusBillingProcessing As String = "899 - Abrechnung läuft"
	Public Const c_strJobStatusBillingCompleted As String = "900 - Abgerechnet"

	Public Const c_strJobStatusAuftragAnDruckereiUebermittelt As String = "910 - Auftrag an Druckerei übermittelt"

	Public Shared Sub ProcessSpooledDocuments()
		clEBriefBase.Spooler.RunProcessSpooledDocuments(Nothing)
	End Sub

	Friend Shared Function GetSpoolerEntries(oDataBlock As clDataBlock, fields() As String, providerTyp As String, where As Action(Of clSQLQuery), Optional groupByProcessID As Boolean = False) As List(Of clSpool)
		Return GetSpoolerEntriesEx(Of clSpool)(oDataBlock, fields, If(providerTyp <> GetType(clEBriefSpooler).Name, New String() {providerTyp, GetType(clEBriefSpooler).Name}, New String() {providerTyp}), where, groupByProcessID)
	End Function

	Public Overloads Sub RunProcessSpooledDocuments(progressReportTarget As clEBriefBase.IProgressReport)
		Dim job As New Func(Of List(Of clSpool), Boolean)(
		Function(spooledFiles As List(Of clSpool)) As Boolean
			Try
				Dim processor As New clEBriefBase.clEBriefBatchProcessor
				processor.ProcessBatch(spooledFiles, progressReportTarget)
				Return True
			Catch ex As Exception
				ShowError(ex, _T("Beim Senden der EBriefs aufgetreten:", Nothing), True)
				clEBriefBase.Instance.RollBack()
				Return False
			End Try
		End Function)
		RunProcessSpooledDocuments(Of clSpool)(progressReportTarget, GetType(clEBriefSpooler).Name, Sub(oSql) oSql.AddSimpleWhereClause("C5804", New String() {c_strJobStatusAddedToSpooler, c_strJobStatusWaitingForPrintImmediately}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False), job)
	End Sub

	Public Function AddPdf(Datablock As clDataBlock, documentKey As String, pdf As String, AddressID As clAddress, strPrintJobXml As String, ridSender As clRowIdentifier, strLetterReason As String, strEBriefBeilagen As String, strEBriefReportSettingsXml As String, printFlags As enPrintFlags, dPublishDate As Date?) As clSpool
		If BeginAddCalled Then
			Return InternalAddPdf(Datablock, documentKey, pdf, AddressID, strPrintJobXml, ridSender, strLetterReason, strEBriefBeilagen, strEBriefReportSettingsXml, printFlags, dPublishDate)
		Else
			Try
				BeginAdd(mstrMassActionRunID)
				Return InternalAddPdf(Datablock, documentKey, pdf, AddressID, strPrintJobXml, ridSender, strLetterReason, strEBriefBeilagen, strEBriefReportSettingsXml, printFlags, dPublishDate)
			Catch ex As Exception
				BeginAddCalled = False
				Return Nothing
			Finally
				If BeginAddCalled Then
					Commit()
				End If
			End Try
		End If
	End Function

	Private Function InternalAddPdf(Datablock As clDataBlock, documentKey As String, pdf As String, AddressID As clAddress, strPrintJobXml As String,
																		 ridSender As clRowIdentifier, strLetterReason As String, strEBriefBeilagen As String, strEBriefReportSettingsXml As String,
																		 printFlags As enPrintFlags, dPublishDate As Date?) As clSpool
		Dim spoolerItem As New clSpool(Datablock)
		spoolerItem.Providertyp = Me.GetType().Name
		spoolerItem.Startdatum = DateTime.Now
		spoolerItem.BatchID = mstrJobGUID
		spoolerItem.JobID = Nothing
		spoolerItem.JobStatus = c_strJobStatusAddedToSpooler
		spoolerItem.QuellobjektID = documentKey
		spoolerItem.ZusatzID = mstrMassActionRunID
		spoolerItem.DocumentDataType = "eBrief"

		' Collect spool item attributes
		' AddressID packed
		If AddressID IsNot Nothing Then
			spoolerItem.AddressID = AddressID.Key
			spoolerItem.AdditionalInfos = $"Zielland:{AddressID.Land};"
		Else
			spoolerItem.AdditionalInfos = "Zielland:DE;"
		End If
		' Drucker expects duplex setting, ebrief provider uses color setting
		Dim bColor As Boolean = ((printFlags And enPrintFlags.Color) <> 0)
		Dim bDuplex As Boolean = ((printFlags And enPrintFlags.Duplex) <> 0)
		spoolerItem.AdditionalInfos &= $"ColorAndDuplexSetting:{bColor.ToString}&{bDuplex.ToString}"

		' strip garbage
		strEBriefBeilagen = strEBriefBeilagen.Trim(";"c)
		If strEBriefBeilagen.IsNotEmpty Then
			' NOTE Do not change or create strPrintJobXML in the spooler. The local printer expects the values for strEBriefBeilagen and strWasserzeichen there.
			spoolerItem.AdditionalInfos &= $";AttachmentIDs:{strEBriefBeilagen.Replace(";", ",")};"
		End If

		If dPublishDate.HasValue AndAlso dPublishDate > DateTime.Now Then
			spoolerItem.AdditionalInfos &= $";PublishDate:{dPublishDate.Value.ToString("dd.MM.yyy", System.Globalization.CultureInfo.InvariantCulture)}"
		End If

		If strEBriefReportSettingsXml.IsNotEmpty Then
			Dim reportSettingsDoc As XDocument = XDocument.Parse(strEBriefReportSettingsXml)
			' Durchlaufe alle Kinder des Root-Elements und füge sie zum AdditionalInfo hinzu
			For Each strettingsXEl As XElement In reportSettingsDoc.Root.Nodes.OfType(Of XElement)
				spoolerItem.AdditionalInfos &= $";{strettingsXEl.Name}:{strettingsXEl.Value}"
			Next
		End If

		spoolerItem.DocumentPath = pdf
		spoolerItem.PrintJob = strPrintJobXml
		' Fill spooler system fields
		spoolerItem.Sender = If(ridSender IsNot Nothing, $"{ridSender.TableID}_{ridSender.Key}", "")
		spoolerItem.LetterReason = strLetterReason
		spoolerItem.Owner = Datablock.GetOwner(xtbl.SP.Table)

		' Export as pdfs?
		If TypeOf clEBriefBase.Instance Is clEBriefExportAsPDFs Then
			CType(clEBriefBase.Instance, clEBriefExportAsPDFs).InternalAddPdfFromSpoolEntry(spoolerItem)
		End If

		spoolerItem.Save()
		Return spoolerItem
	End Function

	Protected Overrides Sub InternalCommit()
	End Sub

	Public Sub ImmediatelyUploadAndCommitEntry(spoolerItem As clSpool)
		clEBriefBase.AddPdfBatchWorker.ProcessSingleItemImmediately(spoolerItem, True)
	End Sub
End Class

Public Class clEBriefException
	Inherits Exception

	' Summary:
	'     Initialisiert eine neue Instanz der System.Exception-Klasse mit einer angegebenen
	'     Fehlermeldung.
	'
	' Parameters:
	'   message:
	'     Die Meldung, in der der Fehler angegeben wird.
	Public Sub New(message As String)
		MyBase.New(message)
	End Sub

	'
	' Summary:
	'     Initialisiert eine neue Instanz der System.Exception-Klasse mit einer angegebenen
	'     Fehlermeldung und einem Verweis auf die innere Ausnahme, die diese Ausnahme ausgelöst
	'     hat.
	'
	' Parameters:
	'   message:
	'     Die Fehlermeldung, in der der Grund für die aktuelle Ausnahme angegeben wird.
	'
	'   innerException:
	'     Der Verweis auf die innere Ausnahme, die diese Ausnahme verursacht hat.
	Public Sub New(message As String, innerException As Exception)
		MyBase.New(message, innerException)
	End Sub
End Class
