''' <summary>
''' Records a promotion for the Betreuer row in table 50 and archives a remark about it. The
''' constructor creates one UPDATE query in Initialize, and every later step adds to that same
''' query. AdditionalData adds any extra fields, and Save then adds the changed structure and career
''' values, restricts the update to BetreuerNr and the current table-50 owner, and runs it.
''' AdditionalData must therefore be called before Save. Archive works on its own: it compares the
''' same old and new values to build a subject and a remark text.
''' </summary>
Public Class clPromotion

    Inherits clManagedClass

    Public BetreuerNr As String
    Public StrukturBetreuerAlt As String
    Public StrukturBetreuerNeu As String
    Public KarrierestufeAlt As Integer
    Public KarrierestufeNeu As Integer
    Public Kommentar As String
    Public OK As Boolean

    Private m_oSQL As clSQLQuery

    ''' <summary>
    ''' Only values that differ from their old counterparts are written, so an unchanged career
    ''' level leaves field 50635 untouched. The two WHERE clauses restrict the update to this
    ''' Betreuer under the current owner.
    ''' </summary>
    Public Sub Save()

        If StrukturBetreuerAlt <> StrukturBetreuerNeu Then
            m_oSQL.AddFieldAndValue("50650", StrukturBetreuerNeu)
        End If

        If KarrierestufeAlt <> KarrierestufeNeu Then
            m_oSQL.AddFieldAndValue("50635", KarrierestufeNeu)
        End If

        m_oSQL.AddSimpleWhereClause("50000", BetreuerNr)
        m_oSQL.AddSimpleWhereClause("50999", DataBlock.GetDataEngine.GetCurrentOwner("50"))

        m_oSQL.Execute()

    End Sub

    ''' <summary>
    ''' Runs once from the constructor; Save and AdditionalData both depend on m_oSQL created here.
    ''' </summary>
    Private Sub Initialize()
        m_oSQL = New clSQLQuery(DataBlock)
        m_oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
        OK = False
        Additional = False
    End Sub

    Public Additional As Boolean
    ''' <summary>
    ''' Adds the field to the shared UPDATE query at once, so it only takes effect if Save runs
    ''' afterwards.
    ''' </summary>
    Public Sub AdditionalData(strFieldID As String, vData As Object)
        Additional = True
        m_oSQL.AddFieldAndValue(strFieldID, vData)
    End Sub

    ''' <summary>
    ''' If both values change from X to Y and from 2 to 3, the subject is "Änderung Struktur, Neue
    ''' Karrierestufe" and the remark has one line per change, followed by Kommentar.
    ''' </summary>
    Public Sub Archive()

        Dim strBem As String
        Dim strBetreff As String

        strBem = ""
        strBetreff = ""

        If StrukturBetreuerAlt <> StrukturBetreuerNeu Then
            strBem = strBem & "Strukturbetreuer: " & StrukturBetreuerAlt & " auf " & StrukturBetreuerNeu
            strBetreff = strBetreff & "Änderung Struktur"
        End If
        If strBem <> "" Then strBem = strBem & vbCrLf
        If strBetreff <> "" Then strBetreff = strBetreff & ", "

        If KarrierestufeAlt <> KarrierestufeNeu Then
            strBem = strBem & "Karrierestufe: " & KarrierestufeAlt & " auf " & KarrierestufeNeu
            strBetreff = strBetreff & "Neue Karrierestufe"
        End If
        If strBem <> "" Then strBem = strBem & vbCrLf

        If Kommentar <> "" Then strBem = strBem & Kommentar

        ' The subject is never empty after this point, so the archive entry depends only on the
        ' remark text.
        If strBetreff = "" Then strBetreff = "Bemerkung"

        If strBem <> "" AndAlso strBetreff <> "" Then
            Dim am As clArchiveManager = New clArchiveManager(DataBlock, "50")
            am.Archive("", "Bemerkung", strBetreff, strBem,
                       New clRowIdentifier(BetreuerNr, DataBlock.GetDataEngine.GetCurrentOwner("50"), "50"))
        End If

    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        Initialize()
    End Sub

End Class
