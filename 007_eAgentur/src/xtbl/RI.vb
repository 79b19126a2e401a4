' Defines the field codes of table "R7" and returns its entry from mdGlobals.TableMap. The
' constants split into reference IDs, a run of "R75xx" fields (most of whose names begin with
' BewAktuell), the "R78xx" settings and the administration block. Every code starts with "R7", and
' a new field needs that prefix to belong to this table.
Namespace xtbl
Public Class RI
    Public Const TableID As String = "R7"
    Public Const ID As String = "R7000"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' Name des Bewerters
    ''' </summary>
    Public Const Username As String = "R7698"

    ''' <summary>
    ''' Mandanten ID
    ''' </summary>
    Public Const MandatorID As String = "R76H0"

    ''' <summary>
    ''' BasisRisikoID
    ''' </summary>
    Public Const BasisRisikoID As String = "R76R0"

    ''' <summary>
    ''' ObjektID, Ebene and ObjektName are obsolete. References to them still compile but raise
    ''' warnings.
    ''' </summary>
    <Obsolete> Public Const ObjektID As String = "R76R6"

    ''' <summary>
    ''' RisikoKategorieID
    ''' </summary>
    Public Const RisikoKategorieID As String = "R76R2"

    <Obsolete> Public Const Ebene As String = "R7500"
    <Obsolete> Public Const ObjektName As String = "R7501"
    Public Const NaechsterTermin As String = "R7502"
    Public Const BewAktuellKlasse As String = "R7503"
    Public Const BasisDescription As String = "R7504"
    Public Const BasisHinweise As String = "R7505"
    Public Const BewAktuellID As String = "R7506"
    Public Const BewOffenID As String = "R7507"
    Public Const BewAktuellRisikoWert As String = "R7508"
    Public Const BewAktuellRisikoWertGewichtet As String = "R7509"
    Public Const BewAktuellSchadenwirkung As String = "R7510"
    Public Const BewAktuellBewertungsArt As String = "R7511"
    Public Const BewAktuellRatingWert As String = "R7512"
    Public Const BewAktuellRatingQuelle As String = "R7513"
    ''' <summary>
    ''' Type is a Visual Basic keyword, so it must be bracketed where it is declared. Callers can
    ''' write RI.Type without brackets because the name is qualified.
    ''' </summary>
    Public Const [Type] As String = "R7514"
    Public Const MandatorDesignation As String = "R7515"

    ''' <summary>
    ''' Beschreibung
    ''' </summary>
    Public Const Beschreibung As String = "R7800"

    ''' <summary>
    ''' Einstellhinweis
    ''' </summary>
    Public Const Hinweise As String = "R7801"

    ''' <summary>
    ''' Status Analyse
    ''' </summary>
    Public Const Intervall As String = "R7803"

    ''' <summary>
    ''' inaktiv
    ''' </summary>
    Public Const Inaktiv As String = "R7804"

    ''' <summary>
    ''' AlarmDate and AlarmValue have no summary. RB names its matching fields HinweiseAlarmDate and
    ''' HinweiseAlarmValue.
    ''' </summary>
    Public Const AlarmDate As String = "R7805"
    Public Const AlarmValue As String = "R7806"

    ''' <summary>
    ''' Wesentlichkeit
    ''' </summary>
    Public Const Wesentlich As String = "R7807"

    ''' <summary>
    ''' passiv
    ''' </summary>
    Public Const Passiv As String = "R7808"

    ''' <summary>
    ''' Einstellhinweise für Alarm
    ''' </summary>
    Public Const AlarmHinweise As String = "R7809"

    ''' <summary>
    ''' Zusatzbezeichnung
    ''' </summary>
    Public Const AdditionalName As String = "R7810"

    Public Const ManagementStrategy As String = "R7811"

#End Region

#Region "Administration"
    Public Const Changed As String = "R7900"
    Public Const Replicationdate As String = "R7901"
    Public Const Created As String = "R7903"
    Public Const CreatedBy As String = "R7904"
    Public Const Modified As String = "R7907"
    Public Const ModifiedBy As String = "R7908"
    ''' <summary>
    ''' Bezeichner stays active in this table, unlike the obsolete field of the same name in RA.
    ''' </summary>
    Public Const Bezeichner As String = "R7930"
    Public Const Owner As String = "R7999"
#End Region

    ''' <summary>
    ''' The getter indexes mdGlobals.TableMap with TableID on every call. If the map changes between
    ''' calls, the new entry is returned.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RI.TableID)
        End Get
    End Property
End Class
End Namespace
