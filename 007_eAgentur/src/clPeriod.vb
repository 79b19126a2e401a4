''' <summary>
''' Maps a row of table "2B" with begin and end dates to properties via field IDs, and offers a
''' shared factory that queries the row for a period and owner, filling and saving both dates from
''' clCalcTerms only when the row is new.
''' </summary>
Public Class clPeriod : Inherits clRowObjectsBase
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "2B"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("2B800")> Public Property Beginn As Date?
    <FieldID("2B801")> Public Property Ende As Date?

    Shared Function AddPeriod(DataBlock As clDataBlock, strPeriod As String, strOwner As String) As clPeriod
        Dim oPeriod As New clPeriod(DataBlock, DataBlock.QueryRow(New clRowIdentifier(strPeriod, strOwner, xtbl.WP.Table), False))

        ' Rows that already exist come back untouched. Only a row still prepared for adding gets
        ' computed dates and is saved, so calling this again keeps the stored dates.
        If oPeriod.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
            Dim oTerms = New clCalcTerms(strPeriod, 0)

            oPeriod.Beginn = oTerms.FirstDate
            oPeriod.Ende = oTerms.LastDate

            oPeriod.Save()
        End If

        Return oPeriod
    End Function


End Class
