Namespace xtbl
''' <summary>
''' Die Endungen der Feldnummern, die in vielen Tabellen gleich sind: eine Feldnummer ist die TableID
''' und eine dieser drei Zeichen langen Endungen ("6" und eine TableID verweist auf jene Tabelle).
''' </summary>
Public Module mdFieldSuffixes
    ''' <summary>Schlüsselfeld</summary>
    Public Const Entry_ID = "000"
    ''' <summary>Verweis auf den Kunden (Tabelle 10, KU)</summary>
    Public Const Entry_TA = "610"
    ''' <summary>Verweis auf die Adresse (Tabelle B0)</summary>
    Public Const Entry_AddressID = "6B0"
    ''' <summary>Verweis auf die Kontoverbindung (Tabelle B2)</summary>
    Public Const Entry_KontoVerbindung = "6B2"
    ''' <summary>Datum des Eintrags</summary>
    Public Const Entry_Datum = "800"
    ''' <summary>Prüfsumme der Konfiguration</summary>
    Public Const Tag_Config_Hash = "914"
    ''' <summary>Version der Konfiguration</summary>
    Public Const Tag_Config_Version = "916"
    ''' <summary>Pfad der Konfiguration</summary>
    Public Const Tag_Config_Path = "917"
End Module
End Namespace
