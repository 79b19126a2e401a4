' Declares row types of the reporting class, each tied to a table by its TableID attribute and
' exposing its columns as properties through FieldID attributes. The Q0 header row type carries
' the report's flags and the reporter's and group's key figures. When it is built from data, it
' also builds a fund object from its product field. It looks up the delivery period lazily from
' the linked report header. The Q4 detail type only adds constructors to its base.
Imports System.Runtime
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles
Imports System.Xml.Schema
Imports eAgentur.Meldewesen.mdBBk
Imports mimevel

Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk


    <TableID("Q4")>
    Partial Public Class clBBkAWS_Details
        Inherits clRowObjectsBase


        Sub New()

        End Sub

        Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub
    End Class

    <TableID("Q0")>
    Partial Public Class clBBkAWS_Kx
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Set only by the data constructor, so it stays Nothing for objects made with the empty
        ''' constructor.
        ''' </summary>
        Public oFonds As clFonds
        Public arrAufbau As List(Of clRowData)

#Disable Warning IDE1006 ' Naming Styles
        <FieldID("Q0000")>
        Property ID As String
#Enable Warning IDE1006 ' Naming Styles
        <FieldID("Q0501")>
        Property MeldungTyp As String
        <FieldID("Q06P0")>
        Property PlanID As String

        <FieldID("Q06Q3")>
        Property MeldungsKopfID As String
        <FieldID("Q0813")>
        Property Erstmeldung As Boolean
        <FieldID("Q0202")>
        Property NeuMeldungGrund As String
        <FieldID("Q0903")>
        Property MeldungErstelltAm As Date
        ''' <summary>
        ''' Sets the creation timestamp to the local current time (Date.Now, not UTC) whenever
        ''' defaults are applied.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            MeldungErstelltAm = Date.Now
        End Sub


        <FieldID("Q0183")>
        Property GroupDependency As Boolean
        <FieldID("Q0500")>
        Property Produkt As String

        ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                ' A Static local in an instance property is kept per object, so the lookup below
                ' runs only on the first read. Later changes to MeldungsKopfID or to the
                ' underlying data do not refresh the cached terms.
                Static oTerms As clCalcTerms

                ' Reads the first Q3800 value from the row identified by MeldungsKopfID and this
                ' owner in the MK table. It converts that value to text and wraps it in
                ' clCalcTerms. The If operator skips this whole lookup once oTerms is set.
                oTerms = If(oTerms, New clCalcTerms(MakeText(clDataEngine.GetDom(DataBlock, "Q3800", enDOMFunction.DOMFirst,
                                                New clRowIdentifier(MeldungsKopfID, Me.Owner, xtbl.MK.Table), True)), 0))

                Return oTerms
            End Get
        End Property

        ''' <summary>
        ''' The attribute points callers to the field on the md record, but the Q0198 mapping still
        ''' binds this property here.
        ''' </summary>
        <Obsolete("use field in md record")>
        <FieldID("Q0198")>
        Property KonzernNationaleBilanz As Boolean

        <FieldID("Q0175")>
        Property AenderungStammDaten As Boolean
        <FieldID("Q0176")>
        Property Bilanzstichtag As Date
        <FieldID("Q0191")>
        Property Korrekturmeldung As Boolean
        <FieldID("Q0199")>
        Property Storno As Boolean
        <FieldID("Q0197")>
        Property Nachmeldung As Boolean
        <FieldID("Q0196")>
        Property MelderWirtschaftszweig As String
        <FieldID("Q0193")>
        Property MelderBilanzsumme As Decimal
        <FieldID("Q0195")>
        Property MelderUmsatz As Decimal
        <FieldID("Q0192")>
        Property MelderBeschaeftigte As Integer
        <FieldID("Q0201")>
        Property MelderSelbstaendig As Boolean
        <FieldID("Q0186")>
        Property KonzernInterneFNr As String
        <FieldID("Q0187")>
        Property KonzernName As String
        <FieldID("Q0188")>
        Property KonzernSitz As String
        <FieldID("Q0237")>
        Property KonzernLand As String
        <FieldID("Q0190")>
        Property KonzernWirtschaftszweig As String
        <FieldID("Q0185")>
        Property KonzernBilanzsumme As Decimal
        <FieldID("Q0189")>
        Property KonzernUmsatz As Decimal
        <FieldID("Q0184")>
        Property KonzernBeschaeftigte As Integer
        <FieldID("Q0178")>
        Property Fehl_AnteilUeber10 As Boolean
        <FieldID("Q0180")>
        Property Fehl_BeteiligungVorjahr As Boolean
        <FieldID("Q0179")>
        Property Fehl_Beteiligung As Boolean
        <FieldID("Q0181")>
        Property Fehl_BsUeber3 As Boolean
        <FieldID("Q0182")>
        Property Fehl_DreiJahreMeldeFrei As Boolean
        <FieldID("Q0203")>
        Property Mitteilung As String
        <FieldID("Q0205")>
        Property Zahlungsmeldung As Boolean
        <FieldID("Q0204")>
        Property Unterfreigrenze As Boolean
        Sub New()

        End Sub

        Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)

            ' Uses the raw Q0500 string, the same field bound to Produkt, to build the fund once
            ' at construction. Assigning Produkt later does not rebuild oFonds.
            oFonds = New clFonds(DataBlock, oRow.FieldData("Q0500").ValueString)
        End Sub
    End Class

End Class
