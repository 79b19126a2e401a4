Namespace xtbl
''' <summary>
''' Open-item table 6M. ParentID ends in 6M, this table's own ID. Public Const values are compiled
''' into callers, so a changed key reaches other assemblies only after they are rebuilt.
''' </summary>
Public Class OP
	'Tabellen-ID
	Public Const TableID As String = "6M"

	' -- ID
	Public Const ID As String = "6M000"

	' -- Daten --
	'Auszahlungswährung
	Public Const PayoutCurrency As String = "6M500"

	'Bestandskonto
	Public Const ZweckKontoID As String = "6M619"
	'Personenkonto
	Public Const BuchungsdatenID As String = "6M660"

	'Butcungsdaten
	Public Const ParentID As String = "6M66M"

	'Vertriebswege
	Public Const Vertrieb As String = "6M724"

	' Restbetrag
	Public Const Rest As String = "6M800"

	' Offene Post Gesperrt
	Public Const Gesperrt As String = "6M801"

	Public Const ZahlungsZweck As String = "6M802"

	Public Const QuoteProzent As String = "6M803"

	''' <summary>
	''' ZahlungsWaehrung (804) is a separate key from PayoutCurrency (500).
	''' </summary>
	Public Const ZahlungsWaehrung As String = "6M804"

	''' <summary>
	''' Sperrgrund (805) is a separate key from the Gesperrt field (801).
	''' </summary>
	Public Const Sperrgrund As String = "6M805"

	''' <summary>
	''' Freigabe type: [logical]
	''' </summary>
	Public Const Approved As String = "6M806"

	''' <summary>
	''' Freigabe durch type: [character+user]
	''' </summary>
	Public Const ApprovedBy As String = "6M807"

	''' <summary>
	''' Fälligkeitsdatum
	''' </summary>
	Public Const DueDate As String = "6M808"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6M900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6M901"
	'Anlagedatum
	Public Const Created As String = "6M903"
	'Anwender
	Public Const CreatedBy As String = "6M904"
	'Letze berechnung
	Public Const Modified As String = "6M907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6M908"
	'Besitzer
	Public Const Owner As String = "6M999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return TableMap(TableID)
		End Get
	End Property

End Class

''' <summary>
''' Table 6N. WertArt uses the 6G1 ending, as BR.WertArt does, and VertragsNr uses 620, as in ZI and
''' ZT.
''' </summary>
Public Class AN
	'Tabellen-ID
	Public Const TableID As String = "6N"

	' -- ID
	Public Const ID As String = "6N000"
	Public Const VertragsNr As String = "6N620"
	Public Const WertArt As String = "6N6G1"

	' -- Daten --
	Public Const Name As String = "6N800"
	'Anlass
	Public Const Anlass As String = "6N801"
	Public Const Bemerkung As String = "6N802"
	Public Const Beginn As String = "6N803"
	Public Const Ende As String = "6N804"


	''' <summary>
	''' OrigBeginn (805) and OrigEnde (806) are separate keys from Beginn (803) and Ende (804).
	''' </summary>
	Public Const OrigBeginn As String = "6N805"
	Public Const OrigEnde As String = "6N806"
	Public Const Basis As String = "6N807"
	Public Const Start As String = "6N808"
	Public Const Prozent As String = "6N809"
	Public Const Degressiv As String = "6N810"
	Public Const Inaktiv As String = "6N811"
	''' <summary>
	''' Wertart Zusatz ( C_60 -> "B" oder "D")
	''' </summary>
	Public Const WertArtZusatz As String = "6N812"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6N900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6N901"
	'Anlagedatum
	Public Const Created As String = "6N903"
	'Anwender
	Public Const CreatedBy As String = "6N904"
	'Letze berechnung
	Public Const Modified As String = "6N907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6N908"
	'Besitzer
	Public Const Owner As String = "6N999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return TableMap(TableID)
		End Get
	End Property

End Class
End Namespace
