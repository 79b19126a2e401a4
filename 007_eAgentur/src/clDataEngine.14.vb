Imports Microsoft.Data.SqlClient
Imports System.Xml
Imports eAgentur.Tools
Imports Newtonsoft.Json

Partial Public Class clDataEngine
    Implements IDisposable

    ''' <summary>
    ''' Codes are grouped by tens: 1x for deletion failures, 2x for ID changes, 30 for the
    ''' deleted-table state. Only 0 means success.
    ''' </summary>
    Public Enum enDataChangeResult
        enDataChangeOK = 0
        enCannotDeleteRecord = 10    'Beim Löschen aufgetretener Fehler
        enRecordStillReferenced = 11    'Wird noch durch zu löschenden gebraucht
        enCannotChangeID = 20    'ID kann zwar gelesen werden, aber nicht geschrieben (Berechtigungsfehler?)
        enIDAlreadyExists = 21    'Die neue ID existiert bereits
        enTargetRecordDirtyInDeletedTable = 30  'ziehl record ist dirty in deleted tabelle (wenn er geloscht wurde) (nur SQL version1)
        enPreviousRecordDirtyInDeletedTable = 31  'bisheriger record ist dirty in deleted tabelle

    End Enum

    ''' <summary>
    ''' Typ des Datenbankmanagementsystems
    ''' </summary>
    Public Enum enDBType
        ''' <summary>
        ''' Implicit values: SQL_SQLSERVER is 0 and SQL_Postgres is 1. Inserting a member above
        ''' them shifts both.
        ''' </summary>
        SQL_SQLSERVER
        SQL_Postgres
        ''' <summary>
        ''' Value 2 has no member, so casting 2 gives an unnamed enDBType.
        ''' </summary>
        SQL_WebPostgres = 3
        SQL_MimevelLiveRemoteDb = 4 'Just for report vd creator, Client says all fields types of string, and don't do queries with MS Data Access Objects just return RS with SQL Queries '
    End Enum

    Private Enum enFillListType
        enList
        enLookup
        enFieldlist
    End Enum

    Private Enum enCheckFieldTypeStatus
        enFieldTypeOK
        enFieldTypeNOK
        enFieldNotFound
    End Enum

    ''' <summary>
    ''' Möglichkeiten der Konvertierung von unerlaubten XML Zeichen in Feldinhalten
    ''' </summary>
    ''' <remarks>how to escape invalid xml characters, please see https://webdesign.tutsplus.com/articles/characters-you-should-escape-in-xml-documents--webdesign-13749</remarks>
    Friend Enum enEncodeForXml
        ''' <summary>Keine Konvertierung. Feldwert wird 1:1 in die XML geschrieben</summary>
        Disable
        ''' <summary>wenn in Feld ein &amp; , &gt; oder &lt; vorkommt, dann wird _alles_ in die Felder CDATA geschrieben</summary>
        EnableWhenPossible
        ''' <summary>alles in die Felder CDATA schreiben</summary>
        Always
    End Enum

End Class
