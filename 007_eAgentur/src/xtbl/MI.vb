Namespace xtbl
''' <summary>
''' Codes in this class all start with "Q5". The value fields run from Q5001 to Q5007, with Group in
''' the 800 range and the administration fields in the 900 range.
''' </summary>
Public Class MI
    Public Const TableID As String = "Q5"
    Public Const ID As String = "Q5000"

    '¦¦ Einstellen/Datei übertragen ¦¦
    ''' <summary>
    ''' Market Ranking
    ''' </summary>
    Public Const M026_MarketRanking As String = "Q5001"
    ''' <summary>
    ''' Market Code Type
    ''' </summary>
    Public Const M027_MarketCodeType As String = "Q5002"
    ''' <summary>
    ''' MIC Code
    ''' </summary>
    Public Const M028_MICCode As String = "Q5003"
    ''' <summary>
    ''' Aggregated Value Market
    ''' </summary>
    Public Const M029_AggregatedValueMarket As String = "Q5004"
    ''' <summary>
    ''' Instruments Ranking
    ''' </summary>
    Public Const M030_InstrumentsRanking As String = "Q5005"
    ''' <summary>
    ''' Sub Asset Type Code
    ''' </summary>
    Public Const M031_SubAssetTypeCode As String = "Q5006"
    ''' <summary>
    ''' Aggregated Value Sub Asset
    ''' </summary>
    Public Const M032_AggregatedValueSubAsset As String = "Q5007"
    ''' <summary>
    ''' Ends in "Q3", the same ending as [IS].MeldungsKopfID (Q96Q3).
    ''' </summary>
    Public Const MeldungsKopfID As String = "Q56Q3"
    ''' <summary>
    ''' Same 800 suffix as MD.Group (Q4800).
    ''' </summary>
    Public Const Group As String = "Q5800"

    ''' <summary>
    ''' Same suffixes as the other tables' administration fields; this table declares no HideLog.
    ''' </summary>
    Public Const Changed As String = "Q5900"
    Public Const Replicationdate As String = "Q5901"
    Public Const Created As String = "Q5903"
    Public Const CreatedBy As String = "Q5904"
    Public Const Modified As String = "Q5907"
    Public Const ModifiedBy As String = "Q5908"
    Public Const Owner As String = "Q5999"

    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(MI.TableID)
        End Get
    End Property

End Class
End Namespace
