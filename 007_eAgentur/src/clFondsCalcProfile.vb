''' <summary>
''' Calculation profile row that creates the per-product calculation items of a run and picks the
''' period the next run should cover. CopyCalcItem clones an existing item and NewCalcItem builds a
''' new one. Both bind the item to this profile's run for the given period, take start, end and
''' booking date from that period, clear the transaction id and save. FindNextPeriod supplies the
''' period string these two expect.
''' </summary>
<TableID("6F")>
Public Class clFondsCalcProfile
    Inherits clRowObjectsBase

#Region " Constructors "
    Public Sub New()
    End Sub
    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub
#End Region

#Region " Access methods "
    ''' <summary>
    ''' Intervall is used only by FindNextPeriod, to build a term from today when no earlier run
    ''' period exists.
    ''' </summary>
    <FieldID("6F806")>
    Public Property Intervall As clCalcTerms.enCalcTermTypes
    <FieldID("6F800")>
    Public Property Name As String
    ''' <summary>
    ''' When Period is set, FindNextPeriod returns it unchanged without querying the database.
    ''' </summary>
    <FieldID("6F807")>
    Public Property Period As String

#End Region

#Region " Functions "
    Public Function CopyCalcItem(oToCopy As clFondsCalcItem, strPeriod As String) As clFondsCalcItem
        Dim oPeriod As New clCalcTerms(strPeriod)
        ' The clone gets a fresh key from the BR table counter, so saving creates a new row
        ' instead of overwriting oToCopy.
        Dim oReturn = New clFondsCalcItem(DataBlock, oToCopy.Row.CloneForAddNew(xtbl.BR.Table.GetCounterValue(DataBlock))) With {
            .Run = clFondsCalcRun.FindRun(DataBlock, Key, strPeriod)
        }
        ' A name that contains the source run's period text gets it swapped for strPeriod; a name
        ' without that text stays as it is.
        oReturn.Name = oReturn.Name.Replace(oToCopy.Run.Period, strPeriod)
        oReturn.Startdatum = oPeriod.FirstDate
        oReturn.Enddatum = oPeriod.LastDate
        oReturn.Buchungsdatum = oPeriod.LastDate
        oReturn.TransaktionsID = Nothing
        ' Properties set after construction live only on the object until FillRowFromProperties
        ' copies them into the row, so this call must come before Save.
        oReturn.FillRowFromProperties()
        oReturn.Save(DataBlock)
        Return oReturn
    End Function
    Public Function NewCalcItem(strProduct As String, strPeriod As String) As clFondsCalcItem
        Dim oPeriod As New clCalcTerms(strPeriod)
        Dim oReturn = New clFondsCalcItem(DataBlock) With {
            .Owner = strProduct,
            .Run = clFondsCalcRun.FindRun(DataBlock, Key, strPeriod),
            .Startdatum = oPeriod.FirstDate,
            .Enddatum = oPeriod.LastDate,
            .Buchungsdatum = oPeriod.LastDate,
            .TransaktionsID = Nothing
        }
        ' Same ordering as in CopyCalcItem: the row must be filled from the initializer's
        ' properties before saving.
        oReturn.FillRowFromProperties()
        oReturn.Save(DataBlock)
        Return oReturn
    End Function
    ''' <summary> Ermittelt die nächste gültige Wirtschaftsperiode. </summary>
    Public Function FindNextPeriod(strProduct As String) As String
        If IsNotEmpty(Period) Then Return Period
        Dim strSQLGetPeriode As String = "SELECT MAX(BL_WirtschaftsPeriode) " &
            "FROM Agentur_BP_BerechnungsProfile " &
            "INNER JOIN Agentur_BL_BerechnungsLaeufe " &
                "ON BL_CalcProfile = BP_ID " &
                "AND BL_Owner = BP_Owner " &
            "INNER JOIN Fonds_BR_Berechnungen " &
                "ON BR_BerechnungsLauf = BL_ID " &
                "AND BR_Vertrieb = BL_Owner " &
            "WHERE BP_ID = @ID AND BR_Owner = @Owner"

        ' MAX picks the latest period among this profile's runs that already have calculations for
        ' strProduct. An empty result falls through to the Intervall-based term relative to today.
        Dim strLastPeriod As String = MakeText(DataBlock.GetDataEngine.GetValueFromQuery(strSQLGetPeriode, False, {DBLayer.NewParameter("ID", Key), DBLayer.NewParameter("Owner", strProduct)}, True))
        If IsNotEmpty(strLastPeriod) Then Return Use(New clCalcTerms(strLastPeriod, 1)).Term
        Return Use(New clCalcTerms(Intervall, Today, -1)).Term
    End Function

#End Region

End Class
