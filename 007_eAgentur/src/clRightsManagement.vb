Imports System.ComponentModel
Imports mimevel.common.Exceptions

Public Class clRightsManagement
   Inherits clManagedClass
   Implements IDisposable

   'Der aktuelle Rechteumfang
   Private moRights As clRightsList
   Private moUser As clUser
    Public Shared AvailableRights As New Dictionary(Of String, clBaseRight)

   'Definition der Standardrechte
   Public Const Right_Admin As String = "RightAdmin"                    'Dieser Benutzer ist Administrator
   Public Const Right_PowerUser As String = "RightPoweruser"            'Dieser Benutzer ist Poweruser
   Public Const Right_fnStartup As String = "fnStartup"                 'Der Benutzer darf die Anwendung starten
   Public Const Right_fnStartupAif As String = "fnStartupAif"           'Der Benutzer darf die Anwendung im Expertenmodus starten
   Public Const Right_fnStartupMimevelLive As String = "fnStartupMimevelLive" 'Der Benutzer darf den API-Betrieb starten
   Public Const Right_fnShowTracer As String = "fnShowtracer"           'Der Benutzer kann die Trace Console Anzeigen lassen
   Public Const Right_fnQueryDesignerShowSql As String = "fnQueryDesignerShowSql"         'Der Benutzer kann den SQL-Befehl des Abfragedesigners sehen
   Public Const Right_fnTracerButtonSql As String = "fnTracerButtonSql" 'Der Benutzer kann mit dem Tracer SQL ausfürehn
   Public Const Right_fnTestQuery As String = "fnTestQuery"             'Der Benutzer kann Abfragekategorien testen
   Public Const Right_fnTracerAllStatements As String = "fnTracerAllStatements"  'Der Benutzer kann mit dem Tracer alle Statements anzeigen lassen (ohne Recht sieht er nur Select-SQL-Statements)
   Public Const Right_fnInsertProvision As String = "fnInsertProvision" 'Der Benutzer kann die Funktion zum manuellen Einfügen von Provisionen benutzen
   Public Const Right_fnBackup As String = "fnBackup"                   'Der Benutzer kann manuell sichern
   Public Const Right_fnStartDalmeRiaRisikomanagement As String = "fnStartDalmeRiaRisikomanagement" 'Der Benutzer kann den aif-Expert kann das Risikomanagement starten
   Public Const Right_fnStartDalmeRiaMeldewesen As String = "fnStartDalmeRiaMeldewesen" 'Der Benutzer kann den aif-Expert kann das Meldewesen starten
   Public Const Right_fnStartDalmeRiaINVV As String = "fnStartDalmeRiaINVV" 'Der Benutzer kann den aif-Expert kann das Meldewesen INVV starten
   Public Const Right_fnStartDalmeRiaAWS As String = "fnStartDalmeRiaAWS" 'Der Benutzer kann den aif-Expert kann das Meldewesen AWS starten
   Public Const Right_fnStartDalmeRiaAWZEL As String = "fnStartDalmeRiaAWZEL" 'Der Benutzer kann den aif-Expert kann das Meldewesen AWZEL starten
   Public Const Right_fnStartDalmeRiaAUSWI As String = "fnStartDalmeRiaAUSWI" 'Der Benutzer kann den aif-Expert kann das Meldewesen AUSWI starten
   Public Const Right_fnStartDalmeRiaAIFMD As String = "fnStartDalmeRiaAIFMD" 'Der Benutzer kann den aif-Expert kann das Meldewesen "AIFMD" starten
   Public Const Right_fnStartInfoReg As String = "fnStartInfoReg" 'Der Benutzer kann den aif-Expert kann das Meldewesen "Informationsregister" starten
   Public Const Right_fnStartDalmeRiaCRS As String = "fnStartDalmeRiaCRS" 'Der Benutzer kann den aif-Expert kann das Meldewesen CRS starten
   Public Const Right_fnStartDalmeRiaFATCA As String = "fnStartDalmeRiaFATCA" 'Der Benutzer kann den aif-Expert kann das Meldewesen FATCA starten
   Public Const Right_fnStartDalmeRiaFSAK As String = "fnStartDalmeRiaFSAK" 'Der Benutzer kann den aif-Expert kann das Meldewesen FSAK starten
   Public Const Right_fnStartDalmeRiaDAC6 As String = "fnStartDalmeRiaDAC6" 'Der Benutzer kann den aif-Expert kann das Meldewesen DAC6 starten
   Public Const Right_fnStartDalmeRiaTaxDeclaration As String = "fnStartDalmeRiaTaxDeclaration" 'Der Benutzer kann den aif-Expert kann das Meldewesen TaxDeclaration (Steuererklärung) starten
   Public Const Right_fnStartDalmeRiaFEIN As String = "fnStartDalmeRiaFEIN" 'Der Benutzer kann den aif-Expert kann das Meldewesen FEIN starten
   Public Const Right_fnStartDalmeRiaBeteiligungsmanagement As String = "fnStartDalmeRiaBeteiligungsmanagement" 'Der Benutzer kann den aif-Expert kann das Beteiligungsmanagement starten
   Public Const Right_fnStartDalmeRiaThirdParties As String = "fnStartDalmeRiaThirdParties" 'Der Benutzer kann den aif-Expert kann die Drittparteien starten
   Public Const Right_fnStartDalmeRiaControlling As String = "fnStartDalmeRiaControlling" 'Der Benutzer kann den aif-Expert kann das Controlling starten
    Public Const Right_fnCreateCase As String = "fnCreateCase" 'Der Benutzer darf standardmäßig Vorgänge anlegen
    Public Const Right_fnEditCase As String = "fnEditCase" 'Der Benutzer darf standardmäßig Vorgänge bearbeiten
    Public Const Right_fnDeleteCase As String = "fnDeleteCase" 'Der Benutzer darf standardmäßig Vorgänge löschen
    Public Const Right_ShowCorporation As String = "DataShowHideCorporation"  'Der Benutzer sieht nur Daten von bestimmten Gesellschaften
    Public Const Right_ShowProduct As String = "DataShowHideProduct"     'Der Benutzer sieht nur Daten von bestimmten Produkten
    Public Const Right_ShowCompany As String = "DataShowHideCompany"     'Der Benutzer sieht nur Daten von bestimmten Zahlfirmen
    Public Const Right_ShowCustomers As String = "DataHideCustomers"     'Der Benutzer sieht nur Daten von bestimmten Kunden
    Public Const Right_ShowCarers As String = "DataHideCarers"           'Der Benutzer sieht nur Daten von bestimmten Vermittlern
    Public Const Right_ShowReportGroups As String = "DataShowHideReportGroups"  'Der Benutzer sieht nur Daten von bestimmten Berichtsgruppen
    Public Const Right_ShowMandator As String = "DataShowHideMandator"  'Der Benutzer sieht nur Daten von bestimmten Mandanten
    Public Const Right_SaveData As String = "mnuFileSave"                'Der Benutzer sind Daten speichern
    Public Const Right_DatabaseChanges As String = "DatabaseChanges"     'Der Benutzer sind Daten in der Datenbank bearbeiten
    Public Const Right_DeleteData As String = "mnuFileDeleteRecord"      'Der Benutzer sind Daten löschen
    Public Const Right_ExportData As String = "DataExportGrid"           'Der Benutzer kann Daten aus Listen exportieren
    Public Const Right_Trans_Save As String = "transSaveTransaction"     'Der Benutzer kann Buchungen abändern
    Public Const Right_Trans_AddNew As String = "transAddNewTransaction" 'Der Benutzer kann Buchungen hinzufügen
    Public Const Right_Trans_Storno As String = "transStornoTransaction" 'Der Benutzer kann Buchungen stornieren
    Public Const Right_Trans_Export As String = "transExportTransaction" 'Der Benutzer kann Buchungen festschreiben
    Public Const Right_Trans_Journal As String = "transJournalTransaction" 'Der Benutzer kann Buchungen exportieren
    Public Const Right_Trans_Period As String = "transSetJournalingPeriod" 'Der Benutzer kann Buchungsperioden schließen und öffnen
    Public Const Right_Customer_LoginData As String = "Kunde/Zugangsdaten"
    Public Const Right_Agent_LoginData As String = "Vermittler/Zugangsdaten"
    Public Const Right_Customer_PortalLogin As String = "Kunde/AnmeldungImPortal"
    Public Const Right_Agent_PortalLogin As String = "Vermittler/AnmeldungImPortal"
    Public Const Right_WVS_ShowWVOfAllUsers As String = "chkShowProcessesOfAllUsers"
    Public Const Right_WVS_ShowAdminActions As String = "chkShowAdminActions"
    Public Const Right_eBrief_ReleaseDocuments As String = "eBriefReleaseDocuments"
    Public Const Right_Tag_ShowManager As String = "mnuShowTagManager" 'Recht zur Bearbeitung (Hinzufügen, Ändern, Löschen) des Manager von Hinweise und Sperren
    Public Const Right_IBANcom_API As String = "mnuUSEIBANcom" 'Der Benutzer darf die Schnittstelle zu IBAN.com zur Prüfung der Bankverbindungen verwenden

    'OpenData
    ' Basis Recht
    Public Const Right_OpenData As String = "RightOpenDataAPI"

    'Produkte in die über OpenData importiert werden
    Public Const Right_OpenDataImportProduct As String = "RightOpenDataAllowProducts"
    'Der Benutzer darf über die Openddata Api Verträge updaten die  mit seiner Partner id ind er ApiMapping Tabelle verknüpft sind
    Public Const Right_OpenDataFrontDesk As String = "RightOpenDataFrontDesk"
    'Der Benutzer darf über die Openddata Api - für all die daten die er eingeliefert hat die Backoffice apis Aufrufen
    Public Const Right_OpenDataBackOffice As String = "RightOpenDataBackOffice"


    'Recht ob ein Api User die allgemeinen Methoden in mimevelOnline verwenden darf. Die Genaue beschränkung findet in Methodrights statt.
    Public Const Right_mimevelOnlineAPICustom As String = "RightxpectoOnlineAPICustom"

    Public Const Right_mimevelOnlineAPICustomMethods As String = "RightxpectoOnlineAPICustomMethods"

    'Definition der Standardbenutzer
    Public Const Level_Base As Integer = -1 'Das sind Rechte die sowohl für den Defaultuser, als auch die anderen Benutzer gelten sollen
    Public Const User_Base As String = "Base"
    Public Const Level_Default As Integer = 1 'Das sind die Rechte, die bei neuen Benutzern automatisch zugewiesen werden
    Public Const User_Default As String = "Default"
    Public Const Level_ADGroup As Integer = 2 'Das sind die Rechte die über die ADGruppe des Benutzers definiert wurden
    Public Const Level_MimevelGroup As Integer = 3 'Das sind die Rechte die über die mimevel Gruppe des Benutzers definiert wurden. Hier kann also die Software bestimmte Tätigkeiten differenziert werden ohne dabei die Einstellung der Sicherheitszonen ändern zu müssen
    Public Const Level_User As Integer = 4 'Das sind die Rechte die über den Benutzer selbst definiert wurden.
    Public Const Level_Auto As Integer = 50
    Public Const User_Auto As String = "Auto"
    Public Const Level_Admin As Integer = 99  'Rechtelevel fpr Administrator. Ein Administrator hat generell alle Rechte
    Public Const User_Admin As String = "Admin" 'Der Name des Benutzers, der volle Administrationsrechte hat


    <Obsolete("use ApiFrontdesk and APIOpenData")>
    Public Const User_mimevelOnlineAPI As String = "mimevelOnlineAPI" 'Der Name des mimevelOnlineAPI KNZ xnl. Er hat volle Administrationsrechte nur für den Api Aufruf
    Public Const User_FrontdeskApiDefaultUser As String = "Frontdesk-Api-Default-User" ' Fall es nicht besser angegeben - dürfen noch alle verw 
    Public Const User_ApiBackoffice As String = "API-Backoffice" 'Der Name des API_Backoffice KNZ xnb Er hat volle Administrationsrechte nur für den Api Aufruf
    Public Const User_ApiFrontdesk As String = "API-Frontdesk" 'Der Name des API_Frontdesk  KNZ - xnf
    Public Const User_ApiOpenData As String = "API-OpenData" 'Der Name des API_OpenData  KNZ - xno


    'Die Rechteverwaltung arbeitet ausschließlich unter Verwendung der Benutzerrechte. Dies bedeutet, dass alle Rechte, die über das System vergeben werden Lokale Rechte des Anwendungsbenutzers sind
    'Dadurch kann einem Benutzer ohne weiteres Recht gewährt werden. Dies bedingt, ob für die Applikation vollen Zugriff auf die Persönlichen Einstellungen
    ' und selbstverständlich das Arbeiten mit der Datenbank gibt.
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oUser As clUser)
        MyBase.New(DataBlock)

        ' Reload builds a new clRightsList, so every call discards values changed through
        ' SetRightState or AddFullAccess.
        Reload(oUser)
    End Sub

    Friend Sub Reload(ByVal oUser As clUser)
        ' Each right below gets exactly one base-level element. The third AddRight argument is the
        ' element type that assignments for the right are compared against, and "" means no
        ' element differentiation.
        moRights = New clRightsList(oUser)

        'Alle Rechte definieren
        moRights _
            .AddRight(Right_Admin, "Rechte/Administrator (hat immer alle Rechte, Rechte können NICHT entzogen werden)", "") _
            .AddRightElement(enRightsState.enDeny, Level_Base, User_Base)

        moRights _
            .AddRight(Right_PowerUser, "Rechte/Poweruser (hat alle Rechte, Rechte können entzogen werden)", "") _
            .AddRightElement(enRightsState.enDeny, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartup, "Funktion/ixbeRen starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartupAif, "Funktion/dalmeRia starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnShowTracer, "Funktion/Trace Fenster anzeigen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnTracerButtonSql, "Funktion/Tracer Button SQL ausführen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnTestQuery, "Funktion AbfrageTest ausführen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnQueryDesignerShowSql, "Abfragedesigner SQL Anzeigen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnTracerAllStatements, "Tracer alle SQL Statements (Bei Entzug nur Selects)", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnInsertProvision, "Funktion/Provision einfügen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnCreateCase, "Funktion/Vorgang anlegen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnEditCase, "Funktion/Vorgang bearbeiten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnDeleteCase, "Funktion/Vorgang löschen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaRisikomanagement, "Risikomanagement starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaMeldewesen, "Meldewesen starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaINVV, "Meldewesen Bundesbank INVV starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaAWS, "Meldewesen Bundesbank AWS starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaAWZEL, "Meldewesen Bundesbank ZBS - AWZEL starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaAUSWI, "Meldewesen Bundesbank ZBS - AUSWI starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaAIFMD, "Meldewesen AIFMD starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaCRS, "Meldewesen CRS starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaFATCA, "Meldewesen FATCA starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaFSAK, "Meldewesen FSAK starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaDAC6, "Meldewesen DAC6 starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaFEIN, "Meldewesen FEIN starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaBeteiligungsmanagement, "Beteiligungsmanagement starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaControlling, "Controlling starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_fnStartDalmeRiaThirdParties, "Drittparteien starten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
           .AddRight(Right_fnStartInfoReg, "Meldewesen Informationsregister starten", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_ShowCorporation, "Daten/bestimmte Gesellschaften erlauben/verbieten (Gesellschaft nötig)", "2A") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        ' "21" is also the table ID that GetAllowedProductOwners passes to GetFilterCondition.
        moRights _
            .AddRight(Right_ShowProduct, "Daten/bestimmte Produkte erlauben/verbieten (Produktangabe nötig)", "21") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_ShowCompany, "Daten/nur bestimmte Zahlfirmen erlauben/verbieten (Zahlfirma nötig)", "23") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)  '23 = Konto

        moRights _
            .AddRight(Right_ShowReportGroups, "Daten/Berichte aus bestimmten Gruppen erlauben/verbieten (Gruppenangabe nötig)", "97") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base) '97 = ft_Berichtsgruppen

        moRights _
            .AddRight(Right_ShowMandator, "Daten/bestimmte Mandanten erlauben/verbieten (Mandantenangabe nötig)", "H0") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        ' "*" marks rights whose elements are filter conditions. ChechRightDataHide creates its
        ' per-table rights with the same type.
        moRights _
            .AddRight(Right_ShowCustomers, "Daten/nur bestimmte Kunden erlauben/verbieten (Filterbedingung nötig)", "*") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_ShowCarers, "Daten/nur bestimmte Vermittler erlauben/verbieten (Filterbedingung nötig)", "*") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        ' "00" is used for the rights that take table numbers. CheckRightSaveAllow and
        ' CheckRightDeleteAllow pass the table through to the check.
        moRights _
            .AddRight(Right_SaveData, "Daten speichern erlauben/verbieten (Angabe einer oder mehrerer Tabellennummern, leer = alle Tabellen)", "00") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_DeleteData, "Daten löschen erlauben/verbieten (Angabe einer oder mehrerer Tabellennummern, leer = alle Tabellen)", "00") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_ExportData, "Daten aus Listen exportieren erlauben/verbieten", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_DatabaseChanges, "Daten in Datenbank schreiben erlauben/verbieten (Angabe einer oder mehrerer Tabellennummern, leer = alle Tabellen)", "00") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_Trans_Save, "Buchhaltung/Verändern von Buchungen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_Trans_AddNew, "Buchhaltung/Anlegen neuer Buchungen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_Trans_Storno, "Buchhaltung/Stornieren von Buchungen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_Trans_Export, "Buchhaltung/Festschreiben von Buchungen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_Trans_Journal, "Buchhaltung/Exportieren von Buchungen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_Trans_Period, "Buchhaltung/Buchungsperioden schließen und öffnen", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        ' These two Wiedervorlage rights are the only ones allowed at base level.
        moRights _
            .AddRight(Right_WVS_ShowWVOfAllUsers, "Wiedervorlage-Steuerung/Alle Wiedervorlagen Anzeigen", "") _
            .AddRightElement(enRightsState.enAllow, Level_Base, User_Base)

        moRights _
            .AddRight(Right_WVS_ShowAdminActions, "Wiedervorlage-Steuerung/Administrator-Aktionen Anzeigen", "") _
            .AddRightElement(enRightsState.enAllow, Level_Base, User_Base)

        moRights _
            .AddRight(Right_eBrief_ReleaseDocuments, "eBriefe zur Auslieferung freigeben", "") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
            .AddRight(Right_IBANcom_API, "IBAN.com API zur Validierung von Bankverbindungen verwenden", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
           .AddRight(Right_Tag_ShowManager, "Hinweise und Sperren bearbeiten", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
           .AddRight(Right_Customer_LoginData, "Bearbeitung der Logindaten von Kundenlogins", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
           .AddRight(Right_Agent_LoginData, "Bearbeitung der Logindaten von Vermittlerlogins", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
           .AddRight(Right_Customer_PortalLogin, "Kundenlogin ins Portal", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)

        moRights _
           .AddRight(Right_Agent_PortalLogin, "Vermittlerlogin ins Portal", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_Base)


        'OpenData Rechte
        moRights _
           .AddRight(Right_OpenData, "mimevelOnline API Benutzer darf OpenData verwenden", "") _
           .AddRightElement(enRightsState.enDefault, Level_Base, User_ApiOpenData)

        moRights _
          .AddRight(Right_OpenDataFrontDesk, "Der Benutzer darf Verträge über die FrontDesk Endpunkte Updaten, die mit seiner PartnerID in der API-Mapping Tabelle verknüpft sind.", "") _
          .AddRightElement(enRightsState.enDefault, Level_Base, User_ApiOpenData)

        moRights _
          .AddRight(Right_OpenDataBackOffice, "Der Benutzer darf für alle Daten, die er eingeliefert hat, die Backoffice-Endpoints aufrufen.", "") _
          .AddRightElement(enRightsState.enDefault, Level_Base, User_ApiOpenData)

        'Produkt-Rechte
        moRights _
            .AddRight(Right_OpenDataImportProduct, "Produkte, für die Verträge über OpenData eingeliefert werden dürfen.", "21") _
            .AddRightElement(enRightsState.enDeny, Level_Base, User_ApiOpenData)


        'mimevelOnline API Benutzer
        moRights _
            .AddRight(Right_mimevelOnlineAPICustom, "mimevelOnline API Benutzer darf die Customendpoints benutzen (Genauere Konfiguration ist noch notwendig).", "") _
            .AddRightElement(enRightsState.enDeny, Level_Base, User_ApiFrontdesk)

        moRights _
            .AddRight(Right_mimevelOnlineAPICustomMethods, "mimevelOnline API Benutzer darf die Konfigurierten Methoden/Endpunkte aufrufen", "9H") _
            .AddRightElement(enRightsState.enDefault, Level_Base, User_ApiFrontdesk)

        moUser = oUser
        ' Runs after all AddRight calls, so new rights must be added above this line to take part
        ' in QueryRights.
        moRights.QueryRights(Me.DataBlock, moUser)
    End Sub

    Public Function GetAllowedRights() As IEnumerable(Of String)
        Return moRights.GetAllowedRights()
    End Function

    ''' <summary>
    ''' Goes through CheckRight, so this is True when Right_Admin is allowed or when
    ''' moRights.IsAdmin() is True.
    ''' </summary>
    Public Function IsAdmin() As Boolean
        Return CheckRight(Right_Admin)
    End Function

    ''' <summary>
    ''' Also True for administrators, because CheckRight falls back to the admin check.
    ''' </summary>
    Public Function IsPowerUser() As Boolean
        Return CheckRight(Right_PowerUser)
    End Function

    Public ReadOnly Property User() As clUser
        Get
            Return moUser
        End Get
    End Property

    'Konvenienzmethode, um den mimevel Administrator mit allen Rechten auszustatten.
    'Die Methode muss nur nach einem Login des Administrators im Falle von Benutzerrechten aufgerufen werden
    Friend Sub AddFullAccess()
        ' Grants all rights at Level_Admin under User_Admin. The next Reload drops this again.
        moRights.AddFullAccess(Right_Admin, Level_Admin, User_Admin)
    End Sub

    Public Function CheckRightSaveAllow(ByVal tbl As String) As Boolean
        Return CheckRight(Right_SaveData, tbl)
    End Function

    Public Function CheckRightDeleteAllow(ByVal tbl As String) As Boolean
        Return CheckRight(Right_DeleteData, tbl)
    End Function

    '2012-03-01  Falls ein Recht nicht existiert, wird es angelegt (Defaultwert) und überprüft #27900
    Public Function ChechRightDataHide(ByVal tbl As String) As Boolean
        ' The right name is "DataHide" plus the table ID, so "21" gives "DataHide21". tbl must
        ' exist in TableMap, because its FriendlyName is read to build the description before the
        ' right is checked.
        moRights.GetBaseRight(
                "DataHide" & tbl,
                "Daten/nur bestimmte " & mdGlobals.TableMap(tbl).FriendlyName & "(" & tbl & ") erlauben/verbieten (Filterbedingung nötig)", enRightsState.enDefault, "*")
        Return CheckRight("DataHide" & tbl)
    End Function

    'Überprüfung, ob ein Recht erteilt ist (egal in welcher Sicherheitszone). Verweigerungen werden immer ausgegeben
    Public Function CheckRight(ByVal strRight As String, Optional strTable As String = "") As Boolean
        ' moRights is Nothing after Dispose, and this overload then answers False instead of
        ' throwing.
        If moRights Is Nothing Then
            TraceWarn($"CheckRight({strRight}): moRights is nothing. Returning false")
            Return False
        End If

        ' Only enAllow grants here. enDefault counts as not granted, which is the opposite of the
        ' menu handling in SetRight.
        If moRights.GetRightForElement(strRight, strTable) = enRightsState.enAllow Then
            Return True
        End If

        ' For an administrator this returns True even when the right is explicitly enDeny.
        Return moRights.IsAdmin() 'Admin darf alles
    End Function

    Public Function GetRight(ByVal strRight As String, Optional strTable As String = "") As enRightsState
        Dim eRightState = moRights.GetRightForElement(strRight, strTable)
        If eRightState = enRightsState.enAllow Then Return eRightState

        ' Callers never receive enDefault from this overload. It becomes enDeny for
        ' non-administrators and enAllow for administrators.
        Return If(moRights.IsAdmin(), enRightsState.enAllow, enRightsState.enDeny) 'Admin darf alles
    End Function


    ''' <summary>
    ''' Überprüft, ob frei konfigurierte Zusatzkarteiseite (als clPageDescriptor) zur Anzeige kommen darf
    ''' </summary>
    ''' <param name="oTab">Karteikarte</param>
    ''' <returns></returns>
    ''' <remarks> 0) Beginnend mit tbl1, wird geprüft ob ein Lesedatensatz für den eingeloggten Benutzer gefunden werden kann
    '''           Ist das Ergebnis negativ, geht es mit tbl2, tbl3, ... weiter. Wird kein Lesedatensatz gefunden, wird der Tab nicht angezeigt
    '''           Können die Lesedatensätze ermittelt werden, kann
    '''           1) sich der Tab nur auf neue Datensätze beziehen (d.h. Unterdatei bei der Eingabe des Parents noch nicht
    '''              geschrieben)
    '''           oder
    '''           2) sich der Tab bereits auf bestehende Datensätze beziehen
    '''           Im Fall 1) wird die Bestimmung wie folgt durchgeführt:
    '''           2a) Es wird tbl2, tbl3, ... nach Schnittmengen geprüft. Bei Schnittmengen werden die Lesedatensätze von tbl1 und die Schnittmenge der
    '''               Schlesselwerte gebildet. Ist das Ergebnis negativ, wird der Tab nicht angezeigt, ansonsten angezeigt
    '''   
    '''           Für Fall 2) wird die Bestimmung wie folgt beschleunigt:
    '''             Alle bereits geschriebenen Datensätze der Kartei, die in der jeweiligen Tabelle schreibgeschützt sind, werden bei der Anzeige
    '''             des Tabs abgegraut geschrieben. Überall dort wo durch die Auswertung der Leserechte der temporäre These,
    '''             dass ein selektierter Datensatz nicht angezeigt wird, bestätigt wird, werden sämtliche Steuerelemente des Tabs
    '''             permanent readonly geschrieben
    '''   </remarks>
    Public Function CheckRight(ByVal oTab As ucDataExplorer.TabDefinition) As Boolean
        ' An empty level array would make RealLevels(0)(0) fail. The tab is hidden and the case is
        ' logged instead.
        If oTab.RealLevels.Length = 0 Then
            LogError("clRightsManagement", "oTab.RealLevels.Count=0. Returning enDeny", Nothing)
            Return False
        End If

        ' This method applies no administrator fallback. The description lists the first table of
        ' the first level and, when there are at least two levels, the non-empty tables of the
        ' second level only. Example: tables "21", then "23" and "2A" give "Tabelle:21+23|2A".
        Return moRights.GetRight(
            oTab.Name,
            "Hauptkarteireiter/" & oTab.Text & " Tabelle:" &
            oTab.RealLevels(0)(0).Table & If(
                oTab.RealLevels.GetUpperBound(0) > 0,
                "+" & String.Join("|", oTab.RealLevels(1).Where(Function(l) l IsNot Nothing).
                                              Select(Function(l) l.Table).ToArray), ""), enRightsState.enDefault) = enRightsState.enAllow
    End Function

    ''' <summary>
    ''' Überprüft, ob frei konfigurierte Zusatzkarteiseite (als clPageDescriptor) zur Anzeige kommen darf
    ''' </summary>
    ''' <param name="oTab">Karteikarte</param>
    Public Function CheckRight(ByVal oTab As ucDataExplorer.clPageList.clPageDescriptor, strAdditionalName As String) As Boolean
        Return moRights.GetRight(
            oTab.Name,
            "Karteireiter/" & strAdditionalName & "/" & oTab.Name, enRightsState.enDefault) = enRightsState.enAllow
    End Function

    ''' <summary>
    ''' Überprüft, ob eine Aktion (derzeit nur "edit") auf einer frei konfigurierten Zusatzkarteiseite erlaubt ist
    ''' </summary>
    ''' <param name="oTab">Karteikarte</param>
    Public Function CheckRight(ByVal oTab As ucDataExplorer.clPageList.clPageDescriptor, strAdditionalName As String, strAction As String) As Boolean
        ' Only "edit" is accepted, and any other action throws instead of returning False. The
        ' right name is oTab.Name followed by ".edit".
        If strAction <> "edit" Then
            Throw New MimevelException("unknown tab action " & strAction & " for tab " & oTab.Name)
        End If

        Return moRights.GetRight(
            oTab.Name & "." & strAction,
            "Karteireiter/" & strAdditionalName & "/" & oTab.Name & "/Bearbeitung", enRightsState.enDefault) = enRightsState.enAllow
    End Function

    ''' <summary>
    ''' Returns the raw state, including enDefault. Unlike GetRight(String), no administrator
    ''' override is applied.
    ''' </summary>
    Public Function GetRight(ByVal oTab As ucDataExplorer.clPageList.clPageDescriptor, strAdditionalName As String) As enRightsState
        Return moRights.GetRight(
            oTab.Name,
            "Karteireiter/" & strAdditionalName & "/" & oTab.Name, enRightsState.enDefault)
    End Function

    'Vollzugriff auf alle Werte 
    'Rückgabe true: vollzugriff auf alle Werte
    'Rückgabe false: Kein Vollzugriff auf alle Werte
    Friend Function CheckFullRightOnAllElements(ByVal strKey As String) As Boolean
        ' Covers administrators, since CheckRight falls back to IsAdmin.
        If CheckRight(Right_Admin) Then Return True

        ' Passes Nothing as the element type. A Nothing result means the key is not defined as a
        ' right at all.
        Dim moRight As clRight = moRights.GetBaseRight(strKey, "", enRightsState.enDefault, Nothing)
        If moRight Is Nothing Then
            'Das Recht kommt nirgends vor, das ist also frei verwendbar
            Return True
        End If
        ' Full access requires the right to be allowed and to carry no element restrictions. An
        ' allowed right that has elements returns False.
        If GetRight(strKey) = enRightsState.enAllow AndAlso moRight.Elements.Count = 0 Then Return True
        Return False
    End Function

    Public Shared Function CheckAdminPWD(Optional bEndIfWrongPwd As Boolean = True) As Boolean
        Dim eFrm As New frmEnterPassword(mdGlobals._T("Bitte geben Sie das Systempasswort ein:", Nothing))
        If eFrm.ShowDialog() = DialogResult.OK Then
            ' The entry is compared directly with the database password from the settings.
            ' Cancelling the dialog takes the same path as a wrong password.
            If eFrm.GetPassword() = mdGlobals.Settings.DBProps.PWD.Value Then
                Return True
            End If
        End If

        ' Logged both for a wrong password and for a cancelled dialog.
        LogError(NameOf(clRightsManagement), $"User ""{mdActiveDirectory.GetUserNameWithDomain()}"" failed to enter system password.", Nothing)
        '-> Wenn der Useranmeldename nicht Bekannt ist, oder der Admin das Passwort nicht eingeben kann muss die Ausführung abbrechen
        If bEndIfWrongPwd Then
            mdGlobals.ExitApplication()
        End If
        Return False
    End Function

    Public Function GetFilterCondition(ByVal strTableID As String) As String
        Return moRights.GetFilterCondition(strTableID)
    End Function

    Public Function GetAllowedProductOwners(oDataBlock As clDataBlock) As String()
        ' Without a filter condition no WHERE clause is added, and the owner of every product is
        ' returned. Duplicate owners are kept here, unlike in GetAllowedAccountingOwners.
        Dim strFilterCondition = GetFilterCondition("21")

        Dim lstOwners As New List(Of String)
        Dim oDataEngine As clDataEngine = oDataBlock.GetDataEngine()
        Dim oData = oDataEngine.GetDataTableFromQuery(String.Format("SELECT PR_Owner FROM Agentur_PR_Produkte {0}",
                                                      If(mdTools.IsNotEmpty(strFilterCondition),
                                                         "WHERE " & clDataEngine.ParseWhereClause(DataBlock, strFilterCondition, Nothing, Nothing) _
                                                         , "")), True, Nothing, -1)
        For Each row As DataRow In oData.Rows
            lstOwners.Add(mdTypes.MakeText(row.Item(0)))
        Next

        Return lstOwners.ToArray
    End Function

    Public Function GetAllowedAccountingOwners(oDataBlock As clDataBlock, Optional strFilterTable As String = Nothing) As String()
        Dim lstOwners As New List(Of String)

        ' Runs one query per accounting mandator table. Each query selects that table's key field
        ' and applies that table's own filter condition.
        For Each tbl In mdGlobals.TableMap.AccountingMandatorTables
            If Not mdGlobals.TableMap.ContainsKey(tbl) Then Continue For 'The definition for this table cannot be found anymore because it was replaced by a newer version
            ' strFilterTable limits the result to that single table, and the comparison is
            ' case-sensitive.
            If Not mdTools.IsEmpty(strFilterTable) AndAlso Not strFilterTable.Equals(tbl) Then Continue For

            Dim oTabMap = mdGlobals.TableMap(tbl)
            Dim strFilterCondition = GetFilterCondition(tbl)
            Dim oDataEngine As clDataEngine = oDataBlock.GetDataEngine()
            Dim oData = oDataEngine.GetDataTableFromQuery(String.Format("SELECT {0} FROM {1} {2}", oTabMap.KeyField.RealFieldName, oTabMap.SQLTableName,
                                                          If(mdTools.IsNotEmpty(strFilterCondition),
                                                             "WHERE " & clDataEngine.ParseWhereClause(DataBlock, strFilterCondition, Nothing, Nothing) _
                                                             , "")), True, Nothing, -1)
            For Each row As DataRow In oData.Rows
                lstOwners.Add(mdTypes.MakeText(row.Item(0)))
            Next
        Next

        'Double-Entries entfernen
        Return lstOwners.Distinct.ToArray
    End Function

    'Fügt die die Sicherheitszonenbedingung zu einem Filter hinzu
    Public Sub AddFilterConditionToFilter(ByVal oDataBlock As clDataBlock, ByVal strTableID As String, ByVal oFilter As clSQLQueryNew.clFilter)
        Dim strFilterCondition = GetFilterCondition(strTableID)
        ' An empty condition leaves the filter unchanged, so no security zone restriction is
        ' added.
        If mdTools.IsNotEmpty(strFilterCondition) Then
            oFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(oDataBlock, strFilterCondition, Nothing, Nothing)))
        End If
    End Sub

    Friend Sub SetRight(clAction As clAction)
        moRights.SetRight(clAction)
    End Sub

    Friend Sub SetRight(ByVal CustomFormName As String, ByVal oBox As ucCustomFormGroupBox)
        moRights.SetRight(CustomFormName, oBox)
    End Sub

    Public Sub SetRight(ByRef oMenu As ToolStripItemCollection, Optional ByVal strPath As String = "Menu/")
        'Von oben nach unten durchlaufen und die Menübuttons entsprechend setzen
        For Each oItem As ToolStripItem In oMenu
            If TypeOf oItem Is ToolStripButton OrElse TypeOf oItem Is ToolStripMenuItem Then
                Dim strName = oItem.Name

                '2014-24-09 #34263 Muss ignoriert werden
                If strName.StartsWith("mru") Then
                    Continue For
                End If

                ' Toolbar buttons named "btn..." are checked under the matching "mnu..." name.
                ' "btnSave" shares the right "mnuSave" with the menu item that has the same
                ' suffix.
                If Not strName.StartsWith("mnu") AndAlso strName.StartsWith("btn") Then
                    strName = "mnu" & strName.Substring(3)
                End If

                If TypeOf oItem Is ToolStripMenuItem Then

                    Dim strDir As String = strPath & oItem.Text.Replace("&", "")
                    ' A menu item that is already disabled stays disabled. Only an explicit enDeny
                    ' turns it off, so an undefined right leaves it usable. Example: Text "&Datei"
                    ' under "Menu/" gives the description path "Menu/Datei".
                    oItem.Enabled = moRights.GetRight(
                    strName,
                    strDir, enRightsState.enDefault) <> enRightsState.enDeny AndAlso oItem.Enabled
                    ' The recursion runs even when the parent item was just disabled, so child
                    ' rights are still evaluated under the parent's path plus "/".
                    SetRight(CType(oItem, ToolStripMenuItem).DropDownItems, strDir & "/")
                Else
                    ' Unlike menu items, a toolbar button's Enabled is overwritten by the result.
                    ' A button disabled beforehand becomes enabled again unless its right is
                    ' enDeny.
                    oItem.Enabled = moRights.GetRight(
                    strName,
                    "Toolbar/" & oItem.ToolTipText & "/" & oItem.Name, enRightsState.enDefault) <> enRightsState.enDeny
                End If
            End If
        Next
    End Sub

    Public Enum enRightsState
        <Description("verweigern")>
        enDeny = 0      'Benutzer hat kein Recht
        <Description("undefiniert")>
        enDefault = 1   'Das Recht wurde nicht geregelt
        <Description("zulassen")>
        enAllow = 2     'Benutzer darf
    End Enum

    ''' <summary>Rang eines Administratorrechts, das ein Kunde einem Benutzer gibt (clUser.AddAdminRight).</summary>
    Public Enum enFuncAdmin
        enCustomer = Level_User
    End Enum

    Public Sub SetRightState(ByVal strRightName As String, ByVal eRightsState As enRightsState)
        ' Unlike ChechRightDataHide, this does not create an unknown right; it throws instead.
        Dim oRight = moRights._FindBaseRight(strRightName)
        If oRight Is Nothing Then
            Throw New MimevelException(mdGlobals._TF("Das Recht {0} exitiert nicht", New Object() {strRightName}))
        End If
        ' The new value lasts only until the next Reload.
        oRight.SetValue(eRightsState)
    End Sub

#Region "Funktionen für Kompatibilität - Sollten vermieden werden"
    <Obsolete("Bitte clUser.UserID benutzen. Property existiert nur aus Kompatibilitätsgründen (wird noch in Kunden-Scripts verwendet)")>
    Public ReadOnly Property UserName As String
        Get
            Return moUser.UserID
        End Get
    End Property

    <Obsolete("Bitte clUser.UserNtDomain bzw clUser.UserDomain benutzen. Property existiert nur aus Kompatibilitätsgründen (wird noch in Kunden-Scripts verwendet)")>
    Public ReadOnly Property DomainName As String
        Get
            Return moUser.UserNtDomain
        End Get
    End Property
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls do nothing after the first one.
        If Not Me.disposedValue Then
            If disposing Then
                ' After this, CheckRight(String) returns False for every right.
                moRights = Nothing
                moUser = Nothing
            End If
            Me.disposedValue = True
        End If
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setzen Sie diesen Code nicht in eine Überschreibung von Dispose(disposing As Boolean) ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    'Niederer Begriff um ein einzelnes Base Recht zu definieren
    Public Class clBaseRight
        Public Name As String
        Public Desc As String
        Public ElementType As String 'FieldName / Kategorieschlüssel, welcher in der SICHERHEITSZONEN Tabelle verglichen wird, darf bei der Zuweisung eines Rechts an einen Benutzer nur diese Art (zB 2A, zB H0, zB 21 etc.) bzw kein Element (leerer String, wenn es zu keinen Differenzierungen kommt) AllFunctions - Framework - User erfasst, bei allen höherstehenden Sicherheitszonen werden dann, die jeweiligen Elemente erfasst
        'zB werden bei GV_REMINDER als Mandatoren alle Mandatoren aufgelistet, das liegt an dem Eintrag in der Sich./Rechtezone in der Sparte Mandator bei Framework
        'bei der Sich./Rechtezone CCM werden dann die Einzelnen Mandatoren erfasst, welche folgend in der Mandator Spate nicht mehr bearbeitbar sind
    End Class
End Class
