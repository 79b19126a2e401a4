Imports eAgentur
Namespace Global.eAgentur
Partial Public Class clDBProperties

#Region "Singleton"
    ''' <summary>
    ''' Notification Key für die Einstellungen
    ''' </summary>
    Public Const cstrSettingsNotificationKey As String = "Settings"
#End Region
#Region "CounterStart"
#End Region
    ''' <summary>
    ''' Soll das Open per Rechtsklick (auf Dokumente) auf einem RDP-Server den Client aufrufen?
    ''' </summary>

    ''' <summary>
    ''' Die in der Datencheck versionsabhängig auf True gesetzten Redirect-Definitionen werden hier mit einer
    ''' Kommaseparierten Liste inkl Fileextension im Backend verwaltet.
    ''' </summary>
#Region "New ERM"
#End Region
    ''' <summary>
    ''' Filtert die Datensätze, bei deren AnzeigeFelder Gleichheit besteht
    ''' </summary>
    ''' <summary>
    ''' Enthält beim klonen zu ignorierende Feldnamen bei dereb Dedublezierung
    ''' </summary>
    ''' <summary>
    ''' Maximale Anzahl Datensätze die der Ermittelt werden können. 
    ''' </summary>

    ''' <summary>
    ''' Plain String with no property wrapper, unlike its clDBPropertyString partner on the next
    ''' line, which carries the double underscore prefix.
    ''' </summary>

#Region "Multipart docs"
#End Region
#Region "Mail Reader"
    ''' <summary>
    ''' The mail reader region holds the POP3 server, user and password as well as an IMAP4 server.
    ''' </summary>
#End Region
    ''' <summary>
    ''' Bei Briefwahl werden Dokumente gleichen Namens nicht mehr angenommen wenn eines importiert wurde.
    ''' </summary>
#Region "Marketing Coupon Scanner"
#End Region
    ''' <summary>
    ''' Soll die Autormatische Zuweisung von Dokumenten im Archiv nach Identifier (Expression) ausgereichtet werden.
    ''' </summary>

    ''' <summary>
    ''' Resolution, quality and version are Ints. The stationary setting on the next line is a
    ''' Boolean.
    ''' </summary>

    ''' <summary>
    ''' An Int, while the two shipping-type printer fields below are strings.
    ''' </summary>
    ''' <summary>
    ''' Friend, so any code in this assembly can compare against this exact text; changing the
    ''' literal changes what every such comparison matches.
    ''' </summary>


    ''' <summary>
    ''' Bankstammdaten-basierendes zusammenfassen gleicher Tag und Betrag Zahlbuchungen zu einer Gesamtbuchung.
    ''' Betragskontrolle bei CSV-Zahlungsimporten mit der Uploadsumme. (Nur wenn 1 zu 1 Sätze in der Datei stehen).
    ''' </summary>
    ''' <summary>
    ''' Aggregierung auch unter Berücksichtigung des Vertrages, auf den das Geld geht.
    ''' </summary>
    ''' <summary>
    ''' Erzeuge Sammelbuchungen im Rahmen der Zahlungsbuchung, sobald ein Kontoauszug angelegt wurde der Feststeht, dass das Geld eingegangen ist.
    ''' </summary>
    '16.01.2023: Neue Konfiguration Export-Settings


    'Importe

    'Package: Imports.CommissionConfirmationImport
    ''' <summary>
    ''' Both fee values are Doubles, so fractional amounts and percentages such as 2.5 can be held.
    ''' </summary>

    ''' <summary>
    ''' Held as an Int, not as a date type.
    ''' </summary>

    'Mail-Reporting

    ''' <summary>
    ''' Der clMailSender setzt sofern angesteuert einen TimestampMSG in die Dokumentenablage um die Aufträge einzuspoolen. Diese WVDocuemntProcess verweist auf einen MailSender, sodass automatisch alle 30s neue E-Mails aus der Spool-Queue vesucht werden zu verschicken.
    ''' </summary>
    'DefaultComboBoxLists

    ''' <summary>
    ''' Definiert die MÖglichen anzahl einträge des Schnellzugriffsmenüs
    ''' </summary>
    ''' <summary>
    ''' Liste der Etnreis tabllen für die Standard Schnellsuche anzeigen
    ''' </summary>
    ''' <summary>
    ''' Zeit in Sekunden für quicksearchtimeoutfirstcall
    ''' </summary>

    ''' <summary>
    ''' An Int, while the five colour fields that follow are strings.
    ''' </summary>
    'Titelleiste
#Region "Pfade"
    ''' <summary>
    ''' Only the temp path uses clDBPropertyPathTemp; every other path field uses clDBPropertyPath.
    ''' </summary>
    ''' <summary>
    ''' The secret and the key use clDBEncryptedPropertyString rather than clDBPropertyString.
    ''' Swapping the type changes which wrapper class holds the value.
    ''' </summary>
    ''' <summary>
    ''' Both this field and the next are plain clDBPropertyString, not one of the path wrapper types
    ''' used above.
    ''' </summary>

#End Region
    ''' <summary>
    ''' The only clDBPropertyLiveState field, so it is not a plain boolean flag like the other
    ''' switches.
    ''' </summary>
    'Debug-Infos:
    ''' <summary>
    ''' Provisionserlöse sind immer in der Währung des Accounts zu buchen
    ''' </summary>
    ''' <summary>
    ''' Vergleich Transaktionsauswahl mit Selection.
    ''' </summary>
#Region "Wiedervorlage"
    ''' <summary>
    ''' Zeitpunkt in Sunden(Be nach grße) - nach dem eine fällige Aufgabe rot werden soll.
    ''' </summary>
    ''' <summary>
    ''' Die Maske der WV soll nach Speichern und Schließen des Edits automatisch geschlossen werden
    ''' </summary>
    ''' <summary>
    ''' Einstellungen für die Farbe bei Überschreitung des Wiedervorlagedatums -Farben definieren. Kommange getret. Max. 4 Farben
    ''' </summary>
    ''' <summary>
    ''' Vorlage- und Termin Prozesse von Stammdatensätzen in die Liste mit einbinden
    ''' </summary>
    ''' <summary>
    ''' Setzt FilterBedinungung für die wiedervorlage anhand des ProzessesID. Mittels Variablen "process_id" kann kontext abhängig die ID enstpr.gesetzt werden
    ''' </summary>
#End Region
    ''' <summary>
    ''' _PWD uses clDBEncryptedPropertyString and _UID uses clDBPropertyStringProtected, which are
    ''' two different wrapper types for the login pair.
    ''' </summary>
    ''' <summary>
    ''' The only field here whose type is not a clDBProperty wrapper or a plain String, so it cannot
    ''' be handled like the surrounding property fields.
    ''' </summary>
    ''' <summary>
    ''' Uses the encrypted wrapper, while _MasterKey above has its own entry type; keep the two
    ''' types apart when changing either.
    ''' </summary>
#Region "Google Maps"
    ''' <summary>
    ''' Key and provider together form the Google Maps region. The Bing key on the line above is
    ''' outside it.
    ''' </summary>
#End Region
#Region "Konfiguration für Eaccounts"


#End Region

#Region "XmlDatabase"
    ''' <summary>
    ''' A Const, so its value is compiled into each place in this assembly that uses it. It is
    ''' separate from _mbXmlEncodeDatabaseFields below, which is a property object that can hold a
    ''' different value.
    ''' </summary>
    Friend Const cbXmlEncodeDatabaseFieldsDefaultForNewDBs As Boolean = False
#End Region
    ''' <summary>
    ''' Sollte die Konfiguration in der Produktion nicht geändert werden, da die Realierung über Configuration Management abläuft
    ''' </summary>
    ''' <summary>
    ''' Named by three characters only; its type is a Boolean.
    ''' </summary>
#Region "Finance-Pro Activeframe"
    ''' <summary>
    ''' The only field in the Finance-Pro region.
    ''' </summary>
#End Region
    ''' <summary>
    ''' Timeout in min, wann eine Sitzung, die nicht akitv genutzt wird, in den Sperrzustand geraten soll.
    ''' rein betrachtend auf dem Demon ohne Seiteneffekte auf der HTML-Sitzung oder CreateToken
    ''' </summary>
    ''' <summary>
    ''' Gelistete IP-Adressen, für die weiterleitende Proxy Kopfdaten übernommmen werden dürfen.
    ''' </summary>



#Region "ProxyServers"
#End Region
    'additional tables

    ''' <summary>
    ''' Anforderung 1047
    ''' </summary>

#Region "Case Management"
#End Region

    ''' <summary>
    ''' The three web counter patterns are listed in the order T50 and then T20 after T10.
    ''' </summary>

End Class
End Namespace
