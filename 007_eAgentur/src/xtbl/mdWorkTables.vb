Namespace xtbl
''' <summary>
''' Conversion-proposal table 6S. Public Const values are compiled into callers, so a changed key
''' reaches other assemblies only after they are rebuilt. Typ ends in 6U, the TableID of UA. Among
''' these classes, only this one declares Verified (910) and VerifiedBy (911).
''' </summary>
Public Class UV
	'Tabellen-ID
	Public Const TableID As String = "6S"

	' -- ID
	Public Const ID As String = "6S000"
	''' <summary>
	''' Uses the 610 ending, as UT.ZielMgNr and EV.MgNr do.
	''' </summary>
	Public Const MgNr As String = "6S610"

	'Typ des Umwandlungsvorschlags (Person Split, Person Merge, Mandantenübergang, Umwandlung und Ausscheidung und Berichtigung)
	Public Const Typ As String = "6S66U"

	' -- Daten -- 0
	Public Const Mitteilung As String = "6S800"
	'Anzahl der natürlichen Personen
	Public Const AnzNatPers As String = "6S801"
	'Anzahl der juristischen Personen
	Public Const AnzJurPers As String = "6S802"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6S900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6S901"
	'Anlagedatum
	Public Const Created As String = "6S903"
	'Anwender
	Public Const CreatedBy As String = "6S904"
	'Letze berechnung
	Public Const Modified As String = "6S907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6S908"
	'Verifiziert
	Public Const Verified As String = "6S910"
	'Verifiziert durch
	Public Const VerifiedBy As String = "6S911"
	'Besitzer
	Public Const Owner As String = "6S999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			' Looked up through TableMap on each read. This property keeps no copy of the entry.
			Return TableMap(TableID)
		End Get
	End Property

End Class

''' <summary>
''' Table 6T. ZielVertragsNr (320) and QuellVertragsNr (620) share the 20 ending and differ only in
''' the middle digit, as BR.SourceTransaction (36A) and BR.Transaction (66A) do. Typ ends in 6U, the
''' TableID of UA. Vorgang ends in 6S, the TableID of UV.
''' </summary>
Public Class UT
	'Tabellen-ID
	Public Const TableID As String = "6T"

	' -- ID
	Public Const ID As String = "6T000"
	'Ziel Vertragsnummer
	Public Const ZielVertragsNr As String = "6T320"
	'Ziel Mitgliedsnummer
	Public Const ZielMgNr As String = "6T610"
	'Quell-Vertragsnummer
	Public Const QuellVertragsNr As String = "6T620"
	''' <summary>
	''' Tabellen ID der Transaktion
	''' </summary>
	Public Const Transaction As String = "6T66A"

	'Vorgang
	Public Const Vorgang As String = "6T66S"

	'Übertragungsart
	Public Const Typ As String = "6T66U"

	'LogID
	Public Const LogID As String = "6T69C"

	' -- Daten --
	'Vertriebsschlüssel
	Public Const Vertrieb As String = "6T724"

	'Vertragsübergang 
	Public Const VertragsUebergang As String = "6T800"

	'Ergebnisübergang
	Public Const ErgebnisUebergang As String = "6T801"

	'Entnahmeübergang
	Public Const EntnahmeUebergang As String = "6T802"

	'Ziel der Summe Vertrags-Ergebnis
	Public Const ZielSumme As String = "6T803"

	'Übertragungsdatum
	Public Const TransferDate As String = "6T804"

	''' <summary>
	''' Quote in %
	''' </summary>
	Public Const Quote As String = "6T805"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6T900"

	'Replikationsdatum
	Public Const ReplicationDate As String = "6T901"

	'Anlagedatum
	Public Const Created As String = "6T903"

	'Anwender
	Public Const CreatedBy As String = "6T904"

	'Letze berechnung
	Public Const Modified As String = "6T907"

	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6T908"

	'Besitzer
	Public Const Owner As String = "6T999"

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
''' Table 6U, whose ID is the ending of UV.Typ, UT.Typ, CL.UebertrArt and BV.UebertrArt. KeinRN is
''' Obsolete, so any reference to it raises a compiler warning. Version (916) is declared here next
''' to ConfigHash and ConfigPath.
''' </summary>
Public Class UA
	'Tabellen-ID
	Public Const TableID As String = "6U"

	' -- ID
	Public Const ID As String = "6U000"

	' -- Daten --
	Public Const Name As String = "6U800"
	''' <summary>
	''' Hidden here is 807, while LL.Hidden is 804. Same-named fields do not share an ending across
	''' tables.
	''' </summary>
	Public Const Description As String = "6U801"

	' -- Erwerbsart (EA)
	Public Const ErwerbsArt As String = "6U802"

	' -- Entgeltlich 1=Ja, 0=Nein
	Public Const Entgeltlichkeit As String = "6U803"

	''' <summary>
	''' Keine Einwohnermeldedaten 1=Ja, 0=Nein
	''' </summary>
	<Obsolete>
	Public Const KeinRN As String = "6U805"

	''' <summary>
	''' Kategorie der Umwandlungsart
	''' </summary>
	Public Const Category As String = "6U806"

	''' <summary>
	''' Ausgeblendet
	''' </summary>
	Public Const Hidden As String = "6U807"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6U900"

	'Replikationsdatum
	Public Const ReplicationDate As String = "6U901"

	'Anlagedatum
	Public Const Created As String = "6U903"

	'Anwender
	Public Const CreatedBy As String = "6U904"

	'Letze berechnung
	Public Const Modified As String = "6U907"

	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6U908"

	'Hash
	Public Const ConfigHash As String = "6U914"

	'Version
	Public Const Version As String = "6U916"

	'Path
	Public Const ConfigPath As String = "6U917"

	'Besitzer
	Public Const Owner As String = "6U999"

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
''' Table 6V. Role (3B9) and AdressTyp (6B9) share the B9 ending and differ only in the middle
''' digit. UebertrArt ends in 6U, the TableID of UA. DMSTyp here is 805, whereas the document tables
''' use 809.
''' </summary>
Public Class CL
	'Tabellen-ID
	Public Const TableID As String = "6V"

	' -- ID
	Public Const ID As String = "6V000"

	'Übertragungsart*
	Public Const UebertrArt As String = "6V66U"

	''' <summary>
	''' Rolle (ehemals Kategorien)*
	''' </summary>
	Public Const Role As String = "6V3B9"


	''' <summary>
	''' Adresstyp (Natürlich oder juristisch)
	''' </summary>
	Public Const AdressTyp As String = "6V6B9"


	''' <summary>
	''' Berichtswesen*
	''' </summary>
	Public Const Report As String = "6V690"

	''' <summary>
	''' Vertriebsschlüssel
	''' </summary>
	Public Const Vertrieb As String = "6V724"

	' -- Daten --
	'Beteiligungstyp
	Public Const BetArt As String = "6V800"

	'Beteiligungsgrund Ravonat*
	Public Const RV As String = "6V801"

	'Beteiligungsgrund Ranetto*
	Public Const RN As String = "6V802"

	'Ebene der Beteiligung*
	Public Const Ebene As String = "6V803"

	'Bezug des Beteiligungsrecht*
	Public Const PropTyp As String = "6V804"

	'Medientransfer für Dokumentenartikel*
	Public Const DMSTyp As String = "6V805"

	'Beteiligungstyp ist Verpflichtend*
	Public Const Mandatory As String = "6V806"

	'Übertragung materiell auf den Bezugsberechtigen der Beteiligung*
	Public Const TransferToBeneficiary As String = "6V807"

	'Rechtsform des Rechtsträgers des Vorsorgewerkes
	Public Const LegalForm As String = "6V808"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6V900"

	'Replikationsdatum
	Public Const ReplicationDate As String = "6V901"

	'Anlagedatum
	Public Const Created As String = "6V903"

	'Anwender
	Public Const CreatedBy As String = "6V904"

	'Letze berechnung
	Public Const Modified As String = "6V907"

	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6V908"

	'Hash
	Public Const ConfigHash As String = "6V914"

	'Path
	Public Const ConfigPath As String = "6V917"

	'Besitzer
	Public Const Owner As String = "6V999"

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
''' Table 6W. It declares no Modified or ModifiedBy key. ExtID uses 912, the same ending as ExtID in
''' EV, EB, EK and EI. TargetTable, TargetID and TargetOwner use 800 to 802, as in WV.
''' </summary>
Public Class BZ
	'Tabellen-ID
	Public Const TableID As String = "6W"

	' -- ID
	Public Const ID As String = "6W000"

	'  ref(mimevel_customer("6W"))
	Public Const TargetTable As String = "6W800"

	'  ref(mimevel_customer("6W"))
	Public Const TargetID As String = "6W801"

	'  ref(mimevel_customer("6W"))
	Public Const TargetOwner As String = "6W802"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6W900"

	'Replikationsdatum
	Public Const ReplicationDate As String = "6W901"

	'Anlagedatum
	Public Const Created As String = "6W903"

	'Anwender
	Public Const CreatedBy As String = "6W904"

	'Hash
	Public Const ExtID As String = "6W912"

	'Besitzer
	Public Const Owner As String = "6W999"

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
''' Document table 70. EB (71), EK (72) and EI (7A) repeat the same last three characters for the
''' fields they share. Key and Ereignis are the exceptions, with a different ending in each of the
''' four tables.
''' </summary>
Public Class EV
	'Tabellen-ID
	Public Const TableID As String = "70"

	' -- ID
	Public Const ID As String = "70000"
	''' <summary>
	''' The 002 to 007 keys sit in the 0xx range beside the ID and use the same endings in EB, EK
	''' and EI.
	''' </summary>
	Public Const TerminBeginn As String = "70002"
	Public Const TerminEnde As String = "70003"
	Public Const Betreff As String = "70005"
	Public Const Bemerkung As String = "70006"
	Public Const Datei As String = "70007"

	' -- Daten --
	'Bezeichnung des Versionsdokuments
	Public Const VBezeichner As String = "70500"
	Public Const MgNr As String = "70610"
	''' <summary>
	''' Uses the 620 ending, as the VertragsNr fields of ZI, ZT and AN and UT.QuellVertragsNr do.
	''' </summary>
	Public Const Key As String = "70620"
	''' <summary>
	''' Ends in 76, the TableID of ES. EB, EK and EI point the same way at ET, EU and EN.
	''' </summary>
	Public Const Ereignis As String = "70676"
	Public Const ReportID As String = "70690"
	''' <summary>
	''' Uses the 6B0 ending, as BR.AddressID and EK.AddressID do. EB and EI have no key with this
	''' ending.
	''' </summary>
	Public Const AddressID As String = "706B0"

	''' <summary>
	''' Druckjob
	''' </summary>
	Public Const SpoolerID As String = "706C5"
	Public Const t70t10owner As String = "70710"
	'Dokumentart 0=Normales Dokument, 1=Internes Dokument, 2=Wiedervorlage
	Public Const IsProperty As String = "70801"
	'Bezugsobjekt 1. Element des GUID ohne Tabellen-ID (vor 00 am Schluss)
	Public Const [Property] As String = "70802"
	'Zeit des ersten Archivierens
	Public Const ScanDatum As String = "70803"
	'Öffentlich
	Public Const [Public] As String = "70804"
	'Inbound-Dokument
	Public Const Inbound As String = "70805"
	'Source Table
	Public Const SourceTable As String = "70806"
	'Source Record
	Public Const SourceID As String = "70807"
	'Additional Typ
	Public Const SourceOwner As String = "70808"
	''' <summary>
	''' Ends in 809 here and in EB, EK and EI. CL.DMSTyp ends in 805.
	''' </summary>
	Public Const DMSTyp As String = "70809"
	'Scan Nr
	Public Const ScanID As String = "70810"
	'Klasse (geplant Klasse 1 und 2)
	Public Const Klasse As String = "70811"
	'Dokumentstatus (Archiviert, Archiviert ohne Dokument)
	Public Const Status As String = "70812"
	'Destinatär
	Public Const Assigned As String = "70813"
	'Anfrage an
	Public Const AnfrageAn As String = "70814"
	Public Const BeschwGrad As String = "70815"
	''' <summary>
	''' BerichtsID is Obsolete, so referring to it raises a compiler warning. ReportID (690) is a
	''' separate key.
	''' </summary>
	<Obsolete>
	Public Const BerichtsID As String = "70816"
	Public Const MassenlaufNr As String = "70817"
	Public Const BeschwZiel As String = "70818"
	Public Const DownloadUntergruppe As String = "70819"
	Public Const DownloadRolle As String = "70820"
	Public Const DocumentNr As String = "70821"
	Public Const FileHash As String = "70822"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "70900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "70901"
	'Anlagedatum
	Public Const Created As String = "70903"
	'Anwender
	Public Const CreatedBy As String = "70904"
	'Letze berechnung
	Public Const Modified As String = "70907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "70908"
	'Hash
	Public Const ExtID As String = "70912"
	'Besitzer
	Public Const Owner As String = "70999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			' Each read looks up TableMap afresh.
			Return TableMap(TableID)
		End Get
	End Property

End Class

''' <summary>
''' Document table 71. Unlike EV and EK, it has no AddressID key. Unlike EV, it has no MgNr key.
''' </summary>
Public Class EB
	'Tabellen-ID
	Public Const TableID As String = "71"

	' -- ID
	Public Const ID As String = "71000"
	Public Const TerminBeginn As String = "71002"
	Public Const TerminEnde As String = "71003"
	Public Const Betreff As String = "71005"
	Public Const Bemerkung As String = "71006"
	Public Const Datei As String = "71007"

	' -- Daten --
	'Bezeichnung des Versionsdokuments
	Public Const VBezeichner As String = "71500"
	''' <summary>
	''' Key ends in 650 here, against 620 in EV, 610 in EK and 613 in EI.
	''' </summary>
	Public Const Key As String = "71650"
	''' <summary>
	''' Ends in 75, the TableID of ET.
	''' </summary>
	Public Const Ereignis As String = "71675"
	Public Const ReportID As String = "71690"
	'Druckjob
	Public Const SpoolerID As String = "716C5"
	'Dokumentart 0=Normales Dokument, 1=Internes Dokument, 2=Wiedervorlage
	Public Const IsProperty As String = "71801"
	'Bezugsobjekt 1. Element des GUID ohne Tabellen-ID (vor 00 am Schluss)
	Public Const [Property] As String = "71802"
	'Zeit des ersten Archivierens
	Public Const ScanDatum As String = "71803"
	'Öffentlich
	Public Const [Public] As String = "71804"
	'Inbound-Dokument
	Public Const Inbound As String = "71805"
	'Source Table
	Public Const SourceTable As String = "71806"
	'Source Record
	Public Const SourceID As String = "71807"
	'Additional Typ
	Public Const SourceOwner As String = "71808"
	Public Const DMSTyp As String = "71809"
	'Scan Nr
	Public Const ScanID As String = "71810"
	'Klasse (geplant Klasse 1 und 2)
	Public Const Klasse As String = "71811"
	'Dokumentstatus (Archiviert, Archiviert ohne Dokument)
	Public Const Status As String = "71812"
	'Destinatär
	Public Const Assigned As String = "71813"
	'Anfrage an
	Public Const AnfrageAn As String = "71814"
	Public Const BeschwGrad As String = "71815"
	<Obsolete>
	Public Const BerichtsID As String = "71816"
	Public Const MassenlaufNr As String = "71817"
	Public Const BeschwZiel As String = "71818"
	Public Const DownloadUntergruppe As String = "71819"
	Public Const DownloadRolle As String = "71820"
	Public Const DocumentNr As String = "71821"
	Public Const FileHash As String = "71822"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "71900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "71901"
	'Anlagedatum
	Public Const Created As String = "71903"
	'Anwender
	Public Const CreatedBy As String = "71904"
	'Letze berechnung
	Public Const Modified As String = "71907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "71908"
	'Hash
	Public Const ExtID As String = "71912"
	'Besitzer
	Public Const Owner As String = "71999"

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
''' Document table 72. Among the document tables, only this one declares StatusCaption (501) and
''' BetreffCaption (502) next to VBezeichner (500).
''' </summary>
Public Class EK
	'Tabellen-ID
	Public Const TableID As String = "72"

	' -- ID
	Public Const ID As String = "72000"
	Public Const TerminBeginn As String = "72002"
	Public Const TerminEnde As String = "72003"
	Public Const Betreff As String = "72005"
	Public Const Bemerkung As String = "72006"
	Public Const Datei As String = "72007"

	' -- Daten --
	'Bezeichnung des Versionsdokuments
	Public Const VBezeichner As String = "72500"
	Public Const StatusCaption As String = "72501"
	Public Const BetreffCaption As String = "72502"

	''' <summary>
	''' Uses the 610 ending, as the MgNr fields of UV and EV and UT.ZielMgNr do.
	''' </summary>
	Public Const Key As String = "72610"
	''' <summary>
	''' Ends in 74, the TableID of EU.
	''' </summary>
	Public Const Ereignis As String = "72674"
	Public Const ReportID As String = "72690"
	Public Const AddressID As String = "726B0"
	'Druckjob
	Public Const SpoolerID As String = "726C5"
	'Dokumentart 0=Normales Dokument, 1=Internes Dokument, 2=Wiedervorlage
	Public Const IsProperty As String = "72801"
	'Bezugsobjekt 1. Element des GUID ohne Tabellen-ID (vor 00 am Schluss)
	Public Const [Property] As String = "72802"
	'Zeit des ersten Archivierens
	Public Const ScanDatum As String = "72803"
	'Öffentlich
	Public Const [Public] As String = "72804"
	'Inbound-Dokument
	Public Const Inbound As String = "72805"
	'Source Table
	Public Const SourceTable As String = "72806"
	'Source Record
	Public Const SourceID As String = "72807"
	'Additional Typ
	Public Const SourceOwner As String = "72808"
	Public Const DMSTyp As String = "72809"
	'Scan Nr
	Public Const ScanID As String = "72810"
	'Klasse (geplant Klasse 1 und 2)
	Public Const Klasse As String = "72811"
	'Dokumentstatus (Archiviert, Archiviert ohne Dokument)
	Public Const Status As String = "72812"
	'Destinatär
	Public Const Assigned As String = "72813"
	'Anfrage an
	Public Const AnfrageAn As String = "72814"
	Public Const BeschwGrad As String = "72815"
	<Obsolete>
	Public Const BerichtsID As String = "72816"
	Public Const MassenlaufNr As String = "72817"
	Public Const BeschwZiel As String = "72818"
	Public Const DownloadUntergruppe As String = "72819"
	Public Const DownloadRolle As String = "72820"
	Public Const DocumentNr As String = "72821"
	Public Const FileHash As String = "72822"


	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "72900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "72901"
	'Anlagedatum
	Public Const Created As String = "72903"
	'Anwender
	Public Const CreatedBy As String = "72904"
	'Letze berechnung
	Public Const Modified As String = "72907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "72908"
	'Hash
	Public Const ExtID As String = "72912"
	'Besitzer
	Public Const Owner As String = "72999"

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
''' List-entry table 73. Group ends in 79, the TableID of LG, whose own key column is also named
''' Group.
''' </summary>
Public Class LL
	'Tabellen-ID
	Public Const TableID As String = "73"

	' -- ID
	Public Const ID As String = "73000"
	'  FX_LG   QH
	Public Const Group As String = "73679"

	' -- Daten --
	Public Const Key As String = "73801"
	Public Const Caption As String = "73802"
	''' <summary>
	''' Sort here is 803, while ZI.Sort is 899 and BV.Sort is 802. Code cannot rely on a shared
	''' ending for same-named fields.
	''' </summary>
	Public Const Sort As String = "73803"
	Public Const Hidden As String = "73804"
	Public Const AdditionalText As String = "73805"
	''' <summary>
	''' Category here is 806, the same ending as UA.Category.
	''' </summary>
	Public Const Category As String = "73806"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "73900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "73901"
	'Anlagedatum
	Public Const Created As String = "73903"
	'Anwender
	Public Const CreatedBy As String = "73904"
	'Letze berechnung
	Public Const Modified As String = "73907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "73908"
	'Hash
	Public Const ConfigHash As String = "73914"
	'Version
	Public Const Version As String = "73916"
	'Path
	Public Const ConfigPath As String = "73917"
	'Besitzer
	Public Const Owner As String = "73999"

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
''' Event-type table 74, whose ID is the ending of EK.Ereignis. ET, ES and EN use the same field
''' endings. In all four, the key column is named EreignisTyp, not ID.
''' </summary>
Public Class EU
	'Tabellen-ID
	Public Const TableID As String = "74"

	' -- ID
	Public Const EreignisTyp As String = "74000"

	' -- Navigational --
	'Ereignis-Typ darf als Eigenschaft (Bezugsobjekt) eingesetzt werden
	Public Const IsProperty As String = "74801"

	' -- Daten --
	'Gehört zur Group "Datentyp"
	Public Const DatenTypProp As String = "74802"
	'Darf als Freie Eingabe verwendet werden
	Public Const FreieEingabeProp As String = "74803"
	'Aufschrift
	Public Const Caption As String = "74804"

	' -- Felder über ihren Namen (Realname EU_<Name>) --
	Public Const SourceTable As String = "SourceTable"
	Public Const SubDocumentID As String = "SubDocumentID"
	Public Shared ReadOnly Property DocumentID As String
		Get
			Return FieldNametoFormID("DocumentID")
		End Get
	End Property

	''' <summary>FieldID zum Feldnamen, z.B. "SourceTable" über den Realnamen EU_SourceTable.</summary>
	Public Shared Function FieldNametoFormID(strFieldName As String) As String
		Return mdGlobals.FieldMap.FieldIDbyRealName("EU_" & strFieldName)
	End Function

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "74900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "74901"
	'Anlagedatum
	Public Const Created As String = "74903"
	'Anwender
	Public Const CreatedBy As String = "74904"
	'Letze berechnung
	Public Const Modified As String = "74907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "74908"
	'Hash
	Public Const ConfigHash As String = "74914"
	'Path
	Public Const ConfigPath As String = "74917"
	'Besitzer
	Public Const Owner As String = "74999"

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
''' Table 75 has the same field endings as EU. Its ID is the ending of EB.Ereignis.
''' </summary>
Public Class ET
	'Tabellen-ID
	Public Const TableID As String = "75"

	' -- ID
	Public Const EreignisTyp As String = "75000"

	' -- Verwendungs-Felder --
	'Ereignis-Typ darf als Eigenschaft (Bezugsobjekt) eingesetzt werden
	Public Const IsProperty As String = "75801"

	' -- Daten --
	'Gehört zur Group "Datentyp"
	Public Const DatenTypProp As String = "75802"
	'Darf als Freie Eingabe verwendet werden
	Public Const FreieEingabeProp As String = "75803"
	'Aufschrift
	Public Const Caption As String = "75804"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "75900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "75901"
	'Anlagedatum
	Public Const Created As String = "75903"
	'Anwender
	Public Const CreatedBy As String = "75904"
	'Letze berechnung
	Public Const Modified As String = "75907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "75908"
	'Hash
	Public Const ConfigHash As String = "75914"
	'Path
	Public Const ConfigPath As String = "75917"
	'Besitzer
	Public Const Owner As String = "75999"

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
''' Table 76 has the same field endings as EU. Its ID is the ending of EV.Ereignis.
''' </summary>
Public Class ES
	'Tabellen-ID
	Public Const TableID As String = "76"

	' -- ID
	Public Const EreignisTyp As String = "76000"

	' -- Navigational --
	'Ereignis-Typ darf als Eigenschaft (Bezugsobjekt) eingesetzt werden
	Public Const IsProperty As String = "76801"

	' -- Daten --
	'Gehört zur Group "Datentyp"
	Public Const DatenTypProp As String = "76802"
	'Darf als Freie Eingabe verwendet werden
	Public Const FreieEingabeProp As String = "76803"
	'Aufschrift
	Public Const Caption As String = "76804"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "76900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "76901"
	'Anlagedatum
	Public Const Created As String = "76903"
	'Anwender
	Public Const CreatedBy As String = "76904"
	'Letze berechnung
	Public Const Modified As String = "76907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "76908"
	'Hash
	Public Const ConfigHash As String = "76914"
	'Path
	Public Const ConfigPath As String = "76917"
	'Besitzer
	Public Const Owner As String = "76999"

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
''' Work-queue rule table 77. Its ID is the ending of WV.RuleID (78677). Version (916) is declared
''' next to ConfigHash (914) and ConfigPath (917).
''' </summary>
Public Class WR
	'Tabellen-ID
	Public Const TableID As String = "77"

	' -- ID
	Public Const ID As String = "77000"

	' -- Parent --
	'  ref(mimevel_customer("6A."))
	Public Const ProcessID As String = "776A0"

	' -- Navigational --
	'System-Variable liefert Nachsortierung
	Public Const CaseType As String = "7767S"

	' -- Daten --
	'Bedingung für die Anlage des Arbeitsvorrates
	Public Const Condition As String = "77800"

	'Grund der Anlage des Arbeitsvorrates (Meldung)
	Public Const Reason As String = "77801"

	'  FX_TA   QD
	Public Const TargetTable As String = "77802"

	'Erlaubte Zeichen für den Akt (AZ und der Netname)
	Public Const AllowedSystemChars As String = "77803"

	'Wiedervorlage blockieren bei Bearbeitung vor (Jahren/Tagen/Stunden/Minuten) (78089): type: [integer]
	Public Const AllowRecurAfterDays As String = "77804"

	'Arbeitsvorrat wird nicht mehr angelegt (78093): type: [logical]
	Public Const Disabled As String = "77805"

	'Arbeitsvorrat automatisch starten(78096): type: [logical]
	Public Const Autostart As String = "77806"

	'Zusätzliche Prozess-Einstellungen (78100): type: [memo]
	Public Const AdditionalProcessData As String = "77807"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "77900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "77901"
	'Anlagedatum
	Public Const Created As String = "77903"
	'Anwender
	Public Const CreatedBy As String = "77904"
	'Letze berechnung
	Public Const Modified As String = "77907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "77908"
	'Hash
	Public Const ConfigHash As String = "77914"
	'Version
	Public Const Version As String = "77916"
	'Path
	Public Const ConfigPath As String = "77917"
	'Besitzer
	Public Const Owner As String = "77999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			' Looked up through TableMap on every access.
			Return TableMap(TableID)
		End Get
	End Property

End Class

''' <summary>
''' Work-queue case table 78. Created sits at 813 rather than 903, and no key ends in 903 or 904, so
''' a key built from TableID plus 903 is not declared here. TargetTable, TargetID and TargetOwner
''' use 800 to 802, as in BZ. Status is Obsolete, so referring to it raises a compiler warning.
''' </summary>
Public Class WV
	'Tabellen-ID
	Public Const TableID As String = "78"

	' -- ID
	Public Const ID As String = "78000"

	' -- Parent --
	'  FX_WR   QD
	Public Const RuleID As String = "78677"

	'  FX_LL   QC ?
	Public Const SourceID As String = "78678"

	' -- Navigational --
	'Letzer geschlossener Anwender
	Public Const ClosedUser As String = "78698"

	'Zuständig
	Public Const ZUID As String = "786A1"

	'Akt-Aktion
	Public Const ActionID As String = "786A2"

	' -- Daten --
	'  FX_TA   QD
	Public Const TargetTable As String = "78800"

	'  ref(mimevel_customer("78802"))
	Public Const TargetID As String = "78801"

	'  ref(mimevel_customer("78802"))
	Public Const TargetOwner As String = "78802"

	'  ID
	Public Const Creator As String = "78803"

	'  ID
	Public Const Assigned As String = "78804"

	'Anlagedatum (Dokument "78806")
	Public Const [Date] As String = "78805"

	'Wiedervorlage
	Public Const AlarmDate As String = "78806"

	'Grund
	Public Const Reason As String = "78807"

	'Als erstes steht hier immer die Information wer dieses Arbeitsvorratsfall angelegt hat (78809): type: [big character]:empty = 0
	Public Const Text As String = "78808"

	'Status 0:Offen,1:Abgeschlossen:empty = 1:Offen
	<Obsolete>
	Public Const Status As String = "78809"

	' iT ZourWorkflow Sequence: [integer]
	Public Const Sequence As String = "78810"

	'Abgeschlossen am
	Public Const ClosedDate As String = "78811"

	'Anlagedatum: [date+time+user]
	Public Const Created As String = "78813"

	'Priorität (78892): type: [character]
	Public Const Priority As String = "78814"

	'Weitere Targets:: type: [character]
	Public Const AdditionalTargets As String = "78815"

	'Attribut der Prozessausführung:: type: [character]
	Public Const Attributes As String = "78816"

	'Materielle Verarbeitungsanweisung.:: type: [character]
	Public Const ClosedAction As String = "78817"

	'Zusätzliche Daten. Struktur im DB-XML:: type: [memo]
	Public Const AdditionalData As String = "78818"

	'Unterlagen (Daten) für die Aktionsausführung.In der Form eines XML.:: type: [memo]
	Public Const ActionData As String = "78819"

	'78820 Signieren der unterlagen. Signur und Signatur prufung  
	Public Const ActionDataSignature As String = "78820"

	'Reihenfolge der Unteraktion im Prozess der Verarbeitungskette.:: type: [character]
	Public Const SubprocessSequence As String = "78821"

	'Kritischer Prozess (muss von arbeitet werden):: type: [logical]
	Public Const Critical As String = "78823"

	' -- Systemfelder --
	'wird nie replacated, wenn geändert muss der satz repliziert werden
	Public Const Changed As String = "78900"

	'Replikationsdatum
	Public Const ReplicationDate As String = "78901"

	'Letze berechnung
	Public Const Modified As String = "78907"

	'Letze Berechnung durch
	Public Const ModifiedBy As String = "78908"

	'Besitzer
	Public Const Owner As String = "78999"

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
''' Lookup group table 79. Its key column is Group, not ID. CategoryGroup ends in 79, this table's
''' own ID, as LL.Group does.
''' </summary>
Public Class LG
	'Tabellen-ID
	Public Const TableID As String = "79"

	' -- ID
	Public Const Group As String = "79000"

	' -- Navigational --
	Public Const CategoryGroup As String = "79679"

	' -- Daten --
	Public Const Desc As String = "79800"
	Public Const Flags As String = "79801"
	''' <summary>
	''' EnumType (802) directly follows Flags (801).
	''' </summary>
	Public Const EnumType As String = "79802"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "79900"

	'Replikationsdatum
	Public Const ReplicationDate As String = "79901"

	'Anlagedatum
	Public Const Created As String = "79903"

	'Anwender
	Public Const CreatedBy As String = "79904"

	'Letze berechnung
	Public Const Modified As String = "79907"

	'Letze Berechnung durch
	Public Const ModifiedBy As String = "79908"

	'Hash
	Public Const ConfigHash As String = "79914"

	'Version
	Public Const Version As String = "79916"

	'Path
	Public Const ConfigPath As String = "79917"

	'Besitzer
	Public Const Owner As String = "79999"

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
''' Document table 7A. Its field endings match EV's, except that Key uses 613 and Ereignis ends in
''' 7B, the TableID of EN.
''' </summary>
Public Class EI
	'Tabellen-ID
	Public Const TableID As String = "7A"

	' -- ID
	Public Const ID As String = "7A000"
	''' <summary>
	''' The 002 to 007 keys use the same endings as in EV, EB and EK.
	''' </summary>
	Public Const TerminBeginn As String = "7A002"
	Public Const TerminEnde As String = "7A003"
	Public Const Betreff As String = "7A005"
	Public Const Bemerkung As String = "7A006"
	Public Const Datei As String = "7A007"

	' -- Daten --
	'Bezeichnung des Versionsdokuments
	Public Const VBezeichner As String = "7A500"
	'Anlass
	Public Const Key As String = "7A613"
	'Event-Code
	Public Const Ereignis As String = "7A67B"
	'Druckjob
	Public Const SpoolerID As String = "7A6C5"
	Public Const ReportID As String = "7A690"
	'Dokumentart 0=Normales Dokument, 1=Internes Dokument, 2=Wiedervorlage
	Public Const IsProperty As String = "7A801"
	'Bezugsobjekt 1. Element des GUID ohne Tabellen-ID (vor 00 am Schluss)
	Public Const [Property] As String = "7A802"
	'Zeit des ersten Archivierens
	Public Const ScanDatum As String = "7A803"
	'Öffentlich
	Public Const [Public] As String = "7A804"
	'Inbound-Dokument
	Public Const Inbound As String = "7A805"
	'Source Table
	Public Const SourceTable As String = "7A806"
	'Source Record
	Public Const SourceID As String = "7A807"
	'Additional Typ
	Public Const SourceOwner As String = "7A808"
	Public Const DMSTyp As String = "7A809"
	'Scan Nr
	Public Const ScanID As String = "7A810"
	'Klasse (geplant Klasse 1 und 2)
	Public Const Klasse As String = "7A811"
	'Dokumentstatus (Archiviert, Archiviert ohne Dokument)
	Public Const Status As String = "7A812"
	'Destinatär
	Public Const Assigned As String = "7A813"
	'Anfrage an
	Public Const AnfrageAn As String = "7A814"
	Public Const BeschwGrad As String = "7A815"
	<Obsolete>
	Public Const BerichtsID As String = "7A816"
	Public Const MassenlaufNr As String = "7A817"
	Public Const BeschwZiel As String = "7A818"
	''' <summary>
	''' DocumentNr follows BeschwZiel (818) directly. This class declares no 819 or 820 key, unlike
	''' EV, EB and EK.
	''' </summary>
	Public Const DocumentNr As String = "7A821"
	Public Const FileHash As String = "7A822"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "7A900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "7A901"
	'Anlagedatum
	Public Const Created As String = "7A903"
	'Anwender
	Public Const CreatedBy As String = "7A904"
	'Letze berechnung
	Public Const Modified As String = "7A907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "7A908"
	'Hash
	Public Const ExtID As String = "7A912"
	'Besitzer
	Public Const Owner As String = "7A999"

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
''' Table 7B has the same field endings as EU. Its ID is the ending of EI.Ereignis.
''' </summary>
Public Class EN
	'Tabellen-ID
	Public Const TableID As String = "7B"

	' -- ID
	Public Const EreignisTyp As String = "7B000"

	' -- Navigational --
	'Ereignis-Typ darf als Eigenschaft (Bezugsobjekt) eingesetzt werden
	Public Const IsProperty As String = "7B801"

	' -- Daten --
	'Gehört zur Group "Datentyp"
	Public Const DatenTypProp As String = "7B802"
	'Darf als Freie Eingabe verwendet werden
	Public Const FreieEingabeProp As String = "7B803"
	'Aufschrift
	Public Const Caption As String = "7B804"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "7B900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "7B901"
	'Anlagedatum
	Public Const Created As String = "7B903"
	'Anwender
	Public Const CreatedBy As String = "7B904"
	'Letze berechnung
	Public Const Modified As String = "7B907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "7B908"
	'Hash
	Public Const ConfigHash As String = "7B914"
	'Path
	Public Const ConfigPath As String = "7B917"
	'Besitzer
	Public Const Owner As String = "7B999"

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
