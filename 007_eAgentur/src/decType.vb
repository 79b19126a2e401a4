''' <summary>
''' Art eines Eintrags in Tabelle EM (Feld 7J810) für Dokument-Benachrichtigungen.
''' </summary>
Public Enum decType
    DOC_DownloadableDocuments = clInboxItem.enRecipientItemType.enNotification
End Enum
