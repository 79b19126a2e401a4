' Declares the AIFMD reporting row type clAIFMD_AIF, nested in clReportingAIFMD, which holds one
' row's values under the table code Q0 and adds no logic of its own. Each property carries a
' FieldID code, and the class inherits from clRowObjectsBase.
Option Explicit On
Option Strict On

Imports System.Xml.Serialization

Imports System.Collections.Generic

Imports clText = eAgentur.clText
Imports clSystem = eAgentur.clSystem
Imports mimevelCSV = mimevel.common.csharp.csvclass


Partial Public Class clReportingAIFMD

    <TableID("Q0")>
    Partial Public Class clAIFMD_AIF
        Inherits clRowObjectsBase

        ''' <summary>
        ''' These four codes (Q0501, Q06P0, Q0813, Q0500) fall outside the running Q0001 to Q0017
        ''' sequence used below.
        ''' </summary>
        <FieldID("Q0501")>
        Public Property MeldungTyp As String
        <FieldID("Q06P0")>
        Public Property PlanID As String
        <FieldID("Q0813")>
        Public Property Erstmeldung As Boolean

        <FieldID("Q0500")>
        Public Property Produkt As String

        ''' <summary>
        ''' From here the FieldIDs Q0001 to Q0017 rise in step with the F-number prefixes, from F005
        ''' to F049.
        ''' </summary>
        <FieldID("Q0001")>
        Public Property F005_ContentType As Integer
        <FieldID("Q0002")>
        Public Property F006_ReportPeriodStartDate As Date
        <FieldID("Q0003")>
        Public Property F007_ReportPeriodEndDate As Date
        <FieldID("Q0004")>
        Public Property F008_ReportPeriodType As String
        ''' <summary>
        ''' Nullable members can hold no value, while plain Integer, Boolean and Date members
        ''' default to 0, False and the minimum date when unset.
        ''' </summary>
        <FieldID("Q0005")>
        Public Property F009_ReportPeriodYear As Integer?
        <FieldID("Q0006")>
        Public Property F010_ChangeFrequencyCode As String
        <FieldID("Q0007")>
        Public Property F011_ChangeContentsCode As Integer?
        <FieldID("Q0008")>
        Public Property F012_ChangeObligationQuarter As String
        <FieldID("Q0009")>
        Public Property F013_LastReportFlag As Boolean?
        <FieldID("Q0010")>
        Public Property F020_AIFReportCode As Integer
        <FieldID("Q0011")>
        Public Property F023_NoReportingFlag As Boolean
        <FieldID("Q0012")>
        Public Property F031_OldReportMemberState As String
        <FieldID("Q0013")>
        Public Property F032_OldNationalCode As String
        <FieldID("Q0014")>
        Public Property F033_SCFlag As Boolean
        <FieldID("Q0015")>
        Public Property F041_MasterFeederStatus As String
        <FieldID("Q0016")>
        Public Property F048_TotalAmountBC As Decimal?
        <FieldID("Q0017")>
        Public Property F049_BCofAIF As String

        ''' <summary>
        ''' This is a public field rather than a property, and it is the only member without a
        ''' FieldID attribute.
        ''' </summary>
        Public oFonds As clFonds


    End Class

End Class
