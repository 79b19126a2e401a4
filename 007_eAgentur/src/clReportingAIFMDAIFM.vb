' Maps a Q3 table row to typed properties through FieldID attributes, and the row-based
' constructor also loads the matching MI rows into Details, so the detail list is filled as soon
' as the object is built from a row.
Imports System.Xml.Serialization
Imports eAgentur.xtbl

Partial Public Class clReportingAIFMD
  ''' <summary>
  ''' AIFM Hauptfelder und Liste der Details
  ''' </summary>
  <TableID("Q3")>
  Partial Public Class clAIFMD_AIFM
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Stays empty when the parameterless constructor is used.
    ''' </summary>
    Public Details As New List(Of clAIFMD_AIFM_Details)
    Public Sub New()
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
      MyBase.New(DataBlock, oRow)
      Using oSQL As New clSQLQueryNew(enSqlFlags.None)
        oSQL.Fields.AddRange(MI.Table.Fields)
        ' Detail rows are selected where Q56Q3 equals this row's key and Q5999 equals the MI
        ' table's default owner.
        oSQL.Where.AddSimplePart("Q56Q3", Key)
        oSQL.Where.AddSimplePart("Q5999", MI.Table.DefaultOwner())
        For Each oRdMI As clRowData In oSQL.GetRowDataList(DataBlock)
          Details.Add(New clAIFMD_AIFM_Details(DataBlock, oRdMI))
        Next
      End Using
    End Sub

    <FieldID("Q3000")>
    Public Property ID As String
    <FieldID("Q3801")>
    Public Property LieferungKommentar As String
    <FieldID("Q3903")>
    Public Property LieferungErstelltAm As DateTime
    <FieldID("Q3802")>
    Public Property LieferungTestMeldung As Boolean
    ''' <summary>
    ''' Schlussmeldung
    ''' </summary>
    <FieldID("Q3813")>
    Public Property LieferungSchlussMeldung As Boolean
    <FieldID("Q3800")>
    Public Property LieferungPeriode As String
    ''' <summary>
    ''' Builds a new date range from LieferungPeriode on every read, so changes to the period show
    ''' up immediately.
    ''' </summary>
    Public ReadOnly Property LieferungZeitraum As clCalcTerms
      Get
        Return New clCalcTerms(LieferungPeriode, 0)
      End Get
    End Property
    <FieldID("Q3803")>
    Public Property LieferungDateiNummer As Integer

  End Class
End Class
