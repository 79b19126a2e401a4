' Holds the field keys of one table as string constants next to the table identifier "T0", and
' exposes that table's mdFieldmap.TableMap.Entry through a shared Table property that indexes
' mdGlobals.TableMap with the identifier. Every key starts with "T0". The constants are
' compile-time values, so any assembly that references them embeds the text and must be rebuilt if
' a value changes.
Namespace xtbl

Public Class AL
  Public Const TableID As String = "T0"
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(AL.TableID)
    End Get
  End Property

  Public Const [ID] As String = "T0000"
  Public Const [Bank] As String = "T0800"
  Public Const [Kontonummer] As String = "T0801"
  Public Const [Darlehensbetrag] As String = "T0802"
  Public Const [BereitstellungszinsenAb] As String = "T0804"
  Public Const [Bereitstellungszinsen] As String = "T0805"
  Public Const [variabelVerzinst] As String = "T0807"
  Public Const [festVerzinst] As String = "T0808"
  Public Const [ZinssatzFestBis] As String = "T0809"
  Public Const [Intervall] As String = "T0810"
  Public Const [AnzahlRaten] As String = "T0811"
  Public Const [Schlussrate] As String = "T0812"
  Public Const [Sondertilgung] As String = "T0813"
  Public Const [Bemerkung] As String = "T0815"
  Public Const [Euribor] As String = "T0816"
  Public Const [Zinssatz] As String = "T0817"
  Public Const [Status] As String = "T0819"
  Public Const [DarlehensBeginn] As String = "T0820"
  Public Const [DarlehensEnde] As String = "T0821"
  Public Const [BankMaName] As String = "T0824"
  Public Const [BankMaTelefon] As String = "T0825"
  Public Const [BankMaEMail] As String = "T0826"
  Public Const [Restschuld] As String = "T0827"
  Public Const [Datei] As String = "T0828"
  ''' <summary>
  ''' These four keys have a letter in the fourth character where the other keys in AL have a digit.
  ''' </summary>
  Public Const [PlanPostenZins] As String = "T03P1"
  Public Const [PlanPostenTilgung] As String = "T06P1"
  Public Const [PlanPostenZahlung] As String = "T08P1"
  Public Const [AssetID] As String = "T06P7"
  Public Const [Changed] As String = "T0900"
  ''' <summary>
  ''' ReplicationDate differs only in letter case from Replicationdate in the Q tables; VB names are
  ''' case-insensitive, so either spelling resolves.
  ''' </summary>
  Public Const [ReplicationDate] As String = "T0901"
  Public Const [Created] As String = "T0903"
  Public Const [CreatedBy] As String = "T0904"
  Public Const [Modified] As String = "T0907"
  Public Const [ModifiedBy] As String = "T0908"
  Public Const [Owner] As String = "T0999"
End Class

End Namespace
