' Declares the designer half of a campaign form built on frmDataPaneForm: WithEvents controls for
' entering a tag type and comment and for defining a property (group, type, value, description and
' validity dates), plus form-level fields for recipient lists, allowed tables, SQL text, a report
' parameter cache, a data table, a campaign action and loading flags. No procedures appear, so
' these fields act as state shared across the class.
Imports eAgentur.gadget
Imports eAgentur.mdTools
Imports eAgentur.mdNotifications
Imports eAgentur.mdCasytypes
Imports eAgentur.mdReport
Imports eAgentur.mdPrinting
Imports eAgentur.mdMessaging
Imports eAgentur.mdParameters
Imports eAgentur.clAnfrage
Imports eAgentur.clCampaign
Imports System.ComponentModel
Imports eAgentur.clExcelImport
Imports Microsoft.Office
Imports eAgentur.clPrintSpoolerTransaction
Imports eAgentur.clReports
Imports eAgentur.clReportsChargingReports
Imports eAgentur.clDMSMetaData
Imports eAgentur.clPrintSpooler
Imports eAgentur.tables.PrintSpoolerTransactionsTable
Imports eAgentur.clCampaignDmsEventCreation
Imports eAgentur.clCampaignCasePropertyCreation
Imports eAgentur.tables
Imports eAgentur.clDMSTags
Imports eAgentur.dms.enumDirectives

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmCampaign
    Inherits frmDataPaneForm

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets procedures of this class attach to the controls' events through Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents cboTagType As ucCustomFormComboBox
    Friend WithEvents txtTagComent As ucCustomFormTextBox
    Friend WithEvents lblTagComent As ucCustomFormLabel
    Friend WithEvents frCreateProperties As ucCustomFormGroupBox
    Friend WithEvents lblPropertyGroup As ucCustomFormLabel
    Friend WithEvents sbPropertyGroup As ucSearchBox
    Friend WithEvents lblValue As ucCustomFormLabel
    Friend WithEvents lblValidFrom As ucCustomFormLabel
    Friend WithEvents lblDescription As ucCustomFormLabel
    Friend WithEvents lblValidTo As ucCustomFormLabel
    Friend WithEvents txtPropertyDescription As ucCustomFormTextBox
    Friend WithEvents txtPropertyValidTo As ucCustomFormDateField
    Friend WithEvents txtPropertyValidFrom As ucCustomFormDateField
    Friend WithEvents sbPropertyType As ucSearchBox
    Friend WithEvents lblPropertyType As ucCustomFormLabel
    Friend WithEvents mtcPropertyValue As ucCustomFormMultiTypeControl

    Public moUsedObjects As clPossibleObjectsList

    ''' <summary>
    ''' The element type is the recipient type nested in clPossibleObjectsList, the same class as
    ''' moUsedObjects.
    ''' </summary>
    Private moRecipientList As clBindingListView(Of clPossibleObjectsList.clRecipient)

    ''' <summary>
    ''' A Dim at class level is Private, so this and the following fields are reachable only inside
    ''' frmCampaign.
    ''' </summary>
    Dim moAllowedTables As List(Of KeyValuePair(Of String, String))

    Dim mstrSQL As String

    Dim mReportParameterCache As mdReport.ReportParameterCache

    Dim mstrOrigRecipientTable As String

    Dim moDataTable As DataTable

    Dim mAction As clCampaign.enCampaignAction

    ''' <summary>
    ''' VB starts both Boolean flags at False.
    ''' </summary>
    Dim mbBlockUpdates As Boolean

    Dim mbLoadData As Boolean

    Dim moLastFillIdentifier As clRowIdentifier

    ''' <summary>
    ''' No field here uses New, so each reference field is Nothing until assigned.
    ''' </summary>
    Dim oLockUpdatePrintSpooledDocsSettingsXml As clAutoLock

End Class
