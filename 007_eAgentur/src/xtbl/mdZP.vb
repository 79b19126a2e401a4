Namespace xtbl
''' <summary>
''' Table 6P, whose ID is the ending of ZI.PaymentPlan (6Q66P). Tarif, Anlass and Formel are
''' Obsolete, so referring to them raises a compiler warning. Like ZI, UA, CL and LL, this table
''' carries ConfigHash (914) and ConfigPath (917).
''' </summary>
Public Class ZP
	'Tabellen-ID
	Public Const TableID As String = "6P"

	' -- ID
	Public Const ID As String = "6P000"
	'Tarifierungsschlüssel
	<Obsolete>
	Public Const Tarif As String = "6P629"
	'Anlass
	<Obsolete>
	Public Const Anlass As String = "6P800"
	'Formel
	<Obsolete>
	Public Const Formel As String = "6P801"

	' -- Daten --
	Public Const Name As String = "6P802"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6P900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6P901"
	'Anlagedatum
	Public Const Created As String = "6P903"
	'Anwender
	Public Const CreatedBy As String = "6P904"
	'Letze berechnung
	Public Const Modified As String = "6P907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6P908"
	'Hash
	Public Const ConfigHash As String = "6P914"
	'Path
	Public Const ConfigPath As String = "6P917"
	'Besitzer
	Public Const Owner As String = "6P999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			' TableMap is queried on every access. Nothing is cached here.
			Return TableMap(TableID)
		End Get
	End Property

End Class

''' <summary>
''' Table 6Q. PaymentPlan ends in 6P, the TableID of ZP, and ZT.PaymentPlanItemID ends in 6Q, this
''' table's own ID.
''' </summary>
Public Class ZI
	'Tabellen-ID
	Public Const TableID As String = "6Q"

	' -- ID
	Public Const ID As String = "6Q000"
	'Kontonummer entsprechend dem Kontenrahmen
	Public Const Account As String = "6Q500"
	'Gegenkonto
	Public Const ContraAccount As String = "6Q501"
	'Vertragsnummer
	Public Const VertragsNr As String = "6Q620"
	''' <summary>
	''' ParentID (36Q) and SourceID (66Q) both end in this table's own ID. Only the middle digit
	''' tells the two fields apart.
	''' </summary>
	Public Const ParentID As String = "6Q36Q"

	Public Const SourceID As String = "6Q66Q"
	''' <summary>
	''' Ends in 6G2, one past the 6G1 ending used by BR.WertArt and AN.WertArt.
	''' </summary>
	Public Const Verbuchungsvorschrift As String = "6Q6G2"
	'Zahlungsplan
	Public Const PaymentPlan As String = "6Q66P"

	' -- Daten --
	'Start der Ratenzahlung
	Public Const PaymentStart As String = "6Q800"
	''' <summary>
	''' PaymentStart (800 to 803) and RateEnd (810 to 813) share one layout, ten keys apart: base
	''' value, Additional, AdditionalUnit, CalcField. For example, PaymentStartCalcField is 803 and
	''' RateEndCalcField is 813.
	''' </summary>
	Public Const PaymentStartAdditional As String = "6Q801"
	Public Const PaymentStartAdditionalUnit As String = "6Q802"
	Public Const PaymentStartCalcField As String = "6Q803"
	'Ende der Ratenzahlung
	Public Const RateEnd As String = "6Q810"
	Public Const RateEndAdditional As String = "6Q811"
	Public Const RateEndAdditionalUnit As String = "6Q812"
	Public Const RateEndCalcField As String = "6Q813"
	'Anzahl der Raten
	Public Const Rates As String = "6Q820"
	'Zahltag
	Public Const PayDay As String = "6Q821"
	'Ratenintervall
	Public Const RateIntervall As String = "6Q822"
	'Zu erreichender Betrag
	Public Const TargetAmount As String = "6Q830"
	'Anteil in % (Zähler))
	Public Const SharePercantage As String = "6Q831"
	'(Nenner))
	Public Const ShareIdenominator As String = "6Q832"
	'Fixbetrag je Rate
	Public Const FixedRate As String = "6Q833"
	'Berechnungsfeld der Anteile
	Public Const ShareCalcField As String = "6Q834"
	'Berechne mit dem Restbetrag
	Public Const CalcWithRestAmount As String = "6Q835"
	'Zahlungszweck
	Public Const Purpose As String = "6Q840"
	'Valuta der ersten Rate
	Public Const ValutaFirstRate As String = "6Q841"
	'Zahlungart
	Public Const PaymentMethod As String = "6Q842"
	'Buchungstext
	Public Const PostingText As String = "6Q846"
	'Aktivierung bei Verschmelzung von 
	Public Const Activation As String = "6Q897"
	'Deaktiviert
	Public Const Deactivated As String = "6Q898"
	'Sortierfolge in Tabellen und Listen
	Public Const Sort As String = "6Q899"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6Q900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6Q901"
	'Anlagedatum
	Public Const Created As String = "6Q903"
	'Anwender
	Public Const CreatedBy As String = "6Q904"
	'Letze berechnung
	Public Const Modified As String = "6Q907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6Q908"
	'Hash
	Public Const ConfigHash As String = "6Q914"
	'Path
	Public Const ConfigPath As String = "6Q917"
	'Besitzer
	Public Const Owner As String = "6Q999"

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
''' Table 6R. PaymentPlanItemID ends in 6Q, the TableID of ZI, and ParentID ends in 6R, this table's
''' own ID.
''' </summary>
Public Class ZT
	'Tabellen-ID
	Public Const TableID As String = "6R"

	' -- ID
	Public Const ID As String = "6R000"
	'Zahlungsplan
	Public Const PaymentPlan As String = "6R500"
	''' <summary>
	''' PaymentPlanItemRow (501) is a separate key from PaymentPlanItemID (66Q).
	''' </summary>
	Public Const PaymentPlanItemRow As String = "6R501"
	'Vertragsnummer
	Public Const VertragsNr As String = "6R620"
	''' <summary>
	''' Uses the 660 ending, as OP.BuchungsdatenID does.
	''' </summary>
	Public Const BuchungsdatenID As String = "6R660"
	'Transaktion
	Public Const Transaction As String = "6R66A"
	'Zahlungsplanposition
	Public Const PaymentPlanItemID As String = "6R66Q"
	Public Const ParentID As String = "6R66R"

	' -- Daten --
	'Betra
	Public Const Amount As String = "6R800"
	'Valuta
	Public Const Valuta As String = "6R801"
	'Buchungstext
	Public Const PostingText As String = "6R802"
	'Kennzeichen
	Public Const Flags As String = "6R803"
	'Zahlungszweck
	Public Const Purpose As String = "6R804"
	'Zahlungsart
	Public Const PaymentMethod As String = "6R805"
	'Nummer
	Public Const Number As String = "6R806"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6R900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6R901"
	'Anlagedatum
	Public Const Created As String = "6R903"
	'Anwender
	Public Const CreatedBy As String = "6R904"
	'Letze berechnung
	Public Const Modified As String = "6R907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6R908"
	'Besitzer
	Public Const Owner As String = "6R999"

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
