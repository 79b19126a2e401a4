Namespace xtbl
''' <summary>
''' Field keys of table 6I. Public Const strings are copied into every calling assembly at compile
''' time, so changing a value takes effect only after those assemblies are rebuilt.
''' </summary>
Public Class BR
	'Tabellen-ID
	Public Const TableID As String = "6I"

	' -- ID
	Public Const ID As String = "6I000"
	'Gegenkonto dem gebucht wird
	Public Const Gegenkonto2 As String = "6I361"
	'Tabellen ID der Transaktion aus der gebucht wird
	Public Const SourceTransaction As String = "6I36A"
	'Tarifierungsschlüssel auf den gefiltert wird
	Public Const FilterTarif As String = "6I629"
	'Tranche auf die gefiltert wird
	Public Const FilterTranche As String = "6I62D"
	'Gegenkonto dem gebucht wird
	Public Const Gegenkonto As String = "6I661"
	'Prozedur nach der gebucht wird
	Public Const Prozedur As String = "6I662"
	'Transaktion nach der gebucht wird
	Public Const Transaction As String = "6I66A"
	'Salottyp nach dem gebucht wird
	Public Const SaldoType As String = "6I66C"
	'Arbeitsgebiet nach dem gebucht wird
	Public Const TransType As String = "6I66E"
	'Berechungsmodell nach dem gebucht wird
	Public Const BerechnungsLauf As String = "6I66H"
	'Beteiligungstyp auf den gefiltert wird
	Public Const ShareType As String = "6I68C"
	'Kampagne auf die gefiltert wird
	Public Const Kampagne As String = "6I69E"
	'Adressencode auf den gefiltert wird
	Public Const AddressID As String = "6I6B0"
	'Adressencode für Zahlungsverkehr
	Public Const KontoVerbindung As String = "6I6B2"
	'Wertart
	Public Const WertArt As String = "6I6G1"
	'Vertriebsweg nach dem gebucht wird
	Public Const Vertrieb As String = "6I724"
	'Zählerfeld nach dem beteiligt wird
	Public Const Zaehler As String = "6I800"
	'Nennerfeld nach dem beteiligt wird
	Public Const Nenner As String = "6I801"
	'Verteilungsprozente
	Public Const Prozente As String = "6I802"
	'Bezeichnung
	Public Const Name As String = "6I803"
	''' <summary>
	''' Description (804) directly follows Name (803). Same-named fields in UA use 800 and 801
	''' instead.
	''' </summary>
	Public Const Description As String = "6I804"
	'Berechnung bei Startdatum nur ab StartDatum
	Public Const StartDatum As String = "6I805"
	'Dynamisches StartDatum
	Public Const DynamischesStartDatum As String = "6I806"
	'Berechnung bei Enddatum nur bis Enddatum
	Public Const EndDatum As String = "6I807"
	'Buchungsdatum für die Transaktion
	Public Const BuchungsDatum As String = "6I808"
	''' <summary>
	''' FIDStartDatum and FIDEndeDatum are separate keys from StartDatum (805) and EndDatum (807).
	''' </summary>
	Public Const FIDStartDatum As String = "6I809"
	Public Const FIDEndeDatum As String = "6I810"
	'Berechnungsmethode
	Public Const BerechnungsMethode As String = "6I811"
	'Exaktes verteilen
	Public Const ExaktVerteilen As String = "6I812"
	'Saldotyp auf den limitiert werden soll
	Public Const SaldoTypeLimit As String = "6I813"
	'Sofort einbuchen
	Public Const SofortEinbuchen As String = "6I814"
	'Verrechnungszinssatz
	Public Const IndividuellerZinssatz As String = "6I815"
	'Runden
	Public Const RundungStelle As String = "6I816"
	''' <summary>
	''' RundungModus (817) directly follows RundungStelle (816).
	''' </summary>
	Public Const RundungModus As String = "6I817"
	'Kumulativ buchen
	Public Const KumulativBuchen As String = "6I818"
	Public Const ProzentGueltigkeit As String = "6I819"
	'Bericht Einzel
	Public Const ReportEinzel As String = "6I820"
	'Bericht Liste
	Public Const ReportListe As String = "6I821"
	'Saldofeld in der Übertragung
	Public Const SaldoCurrency As String = "6I822"
	'Gleichstellung nur bei Nachzahlung bei neuen Verträgen
	Public Const Gleichstellung As String = "6I823"
	Public Const GleichstellungVorvertraege As String = "6I824"
	'Zu verwendende Wertart
	Public Const UebertragsWertArt As String = "6I825"
	Public Const GleichstellungModus As String = "6I826"
	'Einschränkungen -----
	Public Const FilterVertragsNr As String = "6I830"
	''' <summary>
	''' FilterVertragsNr (830) and FilterNotVertragsNr (832) form an include/exclude pair by name.
	''' FilterBeteiligungsNr (852) and FilterNotBeteiligungsNr (853) form another.
	''' </summary>
	Public Const FilterAbfrage As String = "6I831"
	Public Const FilterNotVertragsNr As String = "6I832"
	'Anlass
	Public Const Anlass As String = "6I833"
	'Aktiv und Inaktiv gemeinsam berechnen
	Public Const AktivAlle As String = "6I834"
	Public Const AktivNeue As String = "6I835"
	'Zahlungszweck
	Public Const ZahlungsZweck As String = "6I836"
	'Formel für Berechnen
	Public Const BerechnungsFormel As String = "6I837"
	''' <summary>
	''' This key is separate from KumulativBuchen (818).
	''' </summary>
	Public Const KumulativBuchenNurZuwaechse As String = "6I838"
	'Zahlungswährung
	Public Const ZahlungsWaehrung As String = "6I839"
	Public Const WertArtZusatz As String = "6I840"
	Public Const BerechnungsFeld As String = "6I841"
	Public Const BerechnungsTyp As String = "6I842"
	''' <summary>
	''' FilterNurAktiv (843) is a separate key from AktivAlle (834) and AktivNeue (835).
	''' </summary>
	Public Const FilterNurAktiv As String = "6I843"
	Public Const WerteNurMitBewertung As String = "6I844"
	Public Const BerechnungsEbene As String = "6I845"
	Public Const BerechnungNurPositiv As String = "6I846"
	Public Const BerechnungsWertArt As String = "6I847"
	Public Const BerechnungsModulKonfiguration As String = "6I848"
	Public Const BerechnungsModul As String = "6I849"
	Public Const BerechnungsWertArtZusatz As String = "6I850"
	Public Const BerechnungsWertAnlass As String = "6I851"
	Public Const FilterBeteiligungsNr As String = "6I852"
	Public Const FilterNotBeteiligungsNr As String = "6I853"
	Public Const FilterBeteiligungsart As String = "6I854"
	Public Const BookZeroAmount As String = "6I855"
	Public Const ExchangeRateSource As String = "6I856"
	''' <summary>
	''' BR.DueDate ends in 857 and OP.DueDate in 808, so these same-named fields cannot be matched
	''' by their last three characters.
	''' </summary>
	Public Const DueDate As String = "6I857"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6I900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6I901"
	'Anlagedatum
	Public Const Created As String = "6I903"
	'Anwender
	Public Const CreatedBy As String = "6I904"
	'Letze berechnung
	Public Const Modified As String = "6I907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6I908"
	'Besitzer
	Public Const Owner As String = "6I999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			' TableMap is looked up on every read. This property keeps no copy of the entry.
			Return TableMap(TableID)
		End Get
	End Property

End Class

''' <summary>
''' Payment-run file table 6J. Its key column is named TransactionID, not ID, so ZV.ID does not
''' compile. Gegenkonto uses the 661 ending, like BR.Gegenkonto and BV.Konto.
''' </summary>
Public Class ZV
	'Tabellen-ID
	Public Const TableID As String = "6J"

	' -- ID
	Public Const TransactionID As String = "6J000"
	'Gegeknkonto weshalb es Zahlunsverkehr gab
	Public Const Gegenkonto As String = "6J661"

	' -- Daten --
	'Währungscode
	Public Const Currency As String = "6J664"
	'Zahlungsverkehrsdateiart
	Public Const FileType As String = "6J801"
	'Zahlungsverkehrsdateiname
	Public Const FileName As String = "6J802"
	'Anzahl Transaktionen
	Public Const Count As String = "6J803"
	'Summe der Transaktionsbeträge
	Public Const Amount As String = "6J804"
	'Löschzeitpunkt der Verarbeitung
	Public Const DeletionDate As String = "6J806"
	'Submitt Datum
	Public Const DateSubmit As String = "6J807"
	'Buchungsdatum
	Public Const DateBooking As String = "6J808"
	'Fälligkeitsdatum
	Public Const DateDue As String = "6J809"
	'Dateiname PDF
	Public Const FileNamePDF As String = "6J810"
	'Dateiname Zahlungsträger
	Public Const FileNameCSV As String = "6J811"
	'Anwender Abfall
	Public Const SubmittedBy As String = "6J812"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6J900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6J901"
	'Anlagedatum
	Public Const Created As String = "6J903"
	'Anwender
	Public Const CreatedBy As String = "6J904"
	'Letze berechnung
	Public Const Modified As String = "6J907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6J908"
	'Besitzer
	Public Const Owner As String = "6J999"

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
''' Exchange-rate table 6K. Currency uses the 664 ending, as ZV.Currency does.
''' </summary>
Public Class WK
	'Tabellen-ID
	Public Const TableID As String = "6K"

	' -- ID
	Public Const ID As String = "6K000"
	'Währung
	Public Const Currency As String = "6K664"

	' -- Daten --
	'Wechselkurs
	Public Const ExchangeRate As String = "6K800"
	'Datum
	Public Const [Date] As String = "6K801"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6K900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6K901"
	'Anlagedatum
	Public Const Created As String = "6K903"
	'Anwender
	Public Const CreatedBy As String = "6K904"
	'Letze berechnung
	Public Const Modified As String = "6K907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6K908"
	'Besitzer
	Public Const Owner As String = "6K999"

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
''' Booking-rule table 6L. Five fields are marked Obsolete, so any reference to them compiles with a
''' warning while the keys stay declared. Gegenkonto (361) and Konto (661) use the same endings as
''' BR.Gegenkonto2 and BR.Gegenkonto.
''' </summary>
Public Class BV
	'Tabellen-ID
	Public Const TableID As String = "6L"

	' -- ID
	Public Const ID As String = "6L000"
	'Gegenkonto dem gebucht wird
	Public Const Gegenkonto As String = "6L361"
	'Konto
	Public Const Konto As String = "6L661"
	'Übertragungsart
	<Obsolete>
	Public Const UebertrArt As String = "6L66U"

	' -- Date --
	'Name der Buchungsvorschrift
	Public Const Name As String = "6L800"
	'Vorschlag für eine Buchungsbeschreibung
	Public Const Buchungstext As String = "6L801"
	'Sortierreihenfolge
	Public Const Sort As String = "6L802"
	'Zusammenzufassen 0=Nein 1=Ja
	<Obsolete>
	Public Const Aggregate As String = "6L803"
	'Übergangsrechnung als Buchungsbeleg 0=Nein 1=Ja
	<Obsolete>
	Public Const UebergBeleg As String = "6L804"
	'Übergangsrechnung zur Valuta 0=Nein 1=Ja
	<Obsolete>
	Public Const UebergValuta As String = "6L805"
	'Ausbuchen 0=Nein 1=Ja
	<Obsolete>
	Public Const Ausbuchen As String = "6L806"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6L900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6L901"
	'Anlagedatum
	Public Const Created As String = "6L903"
	'Anwender
	Public Const CreatedBy As String = "6L904"
	'Letze berechnung
	Public Const Modified As String = "6L907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6L908"
	'Besitzer
	Public Const Owner As String = "6L999"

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
