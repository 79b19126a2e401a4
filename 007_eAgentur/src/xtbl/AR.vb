' Declares the field codes of table P8 as constants and resolves its TableMap entry through Table
' on each read. AssetID (P86P7) and Typ (P86P9) end in the table IDs of AZ (P7) and AY (P9).
Namespace xtbl
Public Class AR
  Public Const TableID As String = "P8"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P8000"
  Public Const AssetID As string = "P86P7"
  Public Const AnteilsArt As string = "P868C"
  Public Const Typ as string = "P86P9"
  Public Const Name As string = "P8800"
  Public Const Runde As String = "P8801"
  Public Const SubRunde As string = "P8802"
  Public Const BeschlussDatum as string = "P8803"
  Public Const Transaction as string = "P8804"
  Public Const AusgabeAnteile as string = "P8805"
  Public Const BewertungVorher As string = "P8806"
  Public Const BewertungNachher As string = "P8807"
  Public Const ZahlDatum As string = "P8808"
  Public Const Bemerkung As string = "P8809"
  Public Const Summierung As string = "P8810"
  Public Const Anteilspreis As string = "P8811"
  Public Const Planung As string = "P8812"
  Public Const LiqFaktor As string = "P8813"
  Public Const LiqVerzinsung As string = "P8814"
  Public Const LiqVorzugsbetrag as string = "P8815"
  Public Const Changed As String = "P8900"
  ''' <summary>
  ''' VB identifiers are case-insensitive, so callers can still write AR.ReplicationDate even though
  ''' this spelling differs from the other classes.
  ''' </summary>
  Public Const Replicationdate As String = "P8901"
  Public Const Created As String = "P8903"
  Public Const CreatedBy As String = "P8904"
  Public Const Modified As String = "P8907"
  Public Const ModifiedBy As String = "P8908"
  Public Const Owner As string = "P8999"
End Class
End Namespace
