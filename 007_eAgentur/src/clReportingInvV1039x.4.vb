' Builds the row objects for the Q0 and Q3 report tables and checks whether an owner's core data
' changed within the delivery period. The shared check runs once per owner, as tracked by a
' caller-supplied list, and reports True when change-log rows exist for the client or for its
' linked account. The Q0 row class loads its structure rows in Fill, then the plan positions for
' each structure row, then each position's transactions within the delivery period, nesting each
' level in the SubRows of the level above. The Q3 row class holds delivery header data and derives
' its period from the Q3800 period text.
Imports eAgentur.Tools


Partial Public Class clReportingInvV1039x

    ''' <summary>
    ''' Returns True when the LO log holds a type "21" row for the client's key, or a type "B0" row
    ''' for the client's 216B0 value. The row's 9C903 must fall within the DataBlock's Q3800 period,
    ''' and its 9C004 must contain one of the field names that GetChangeReportCoreDataFieldsToCheck
    ''' gives for that type. The caller must pass the same list on each call so that owners are not
    ''' queried twice.
    ''' </summary>
    Private Shared Function CheckChangeReportCoreData(DataBlock As clDataBlock, strOwner As String, ByRef lstCheckedCoreData As List(Of String)) As Boolean

        ' Stays False when the owner is new but neither query finds rows.
        CheckChangeReportCoreData = False
        If lstCheckedCoreData.Contains(strOwner) = False Then

            ' The owner is recorded before querying, so a later call for the same owner returns
            ' False even when this call returned True.
            lstCheckedCoreData.Add(strOwner)

            Dim rdAppClient = DataBlock.QueryRow(New clRowIdentifier(strOwner, strOwner, xtbl.PR.Table))
            Dim oSQLChange As New clSQLQueryNew(xtbl.LO.Table)
            oSQLChange.Where.AddSimplePart("9C002", rdAppClient.Key)
            oSQLChange.Where.AddSimplePart("9C001", "21")
            ' The period comes from the DataBlock's Q3800 value, not from the client row, and the
            ' same condition object is reused by the account query below.
            Dim wcBy9C903 As New clSQLQueryNew.clConditionBetween("9C903", New clCalcTerms(DataBlock("Q3800").ValueString).FirstDate, New clCalcTerms(DataBlock("Q3800").ValueString).LastDate)
            oSQLChange.Where.Parts.Add(wcBy9C903)

            ' OR logic makes a log row match when 9C004 contains any listed name, e.g. names "X"
            ' and "Y" give 9C004 LIKE %X% OR 9C004 LIKE %Y%.
            Dim oFltr As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            For Each strField In GetChangeReportCoreDataFieldsToCheck("21")
                oFltr.AddSimplePart("9C004", "%" & strField & "%", enClause_Operator.Clause_Like)
            Next
            oSQLChange.Where.Parts.Add(oFltr)

            'Kundenänderungsmeldung
            If oSQLChange.GetRowDataList(DataBlock).Count > 0 Then
                Return True
            End If

            ' The account check runs only when the client row has a non-empty 216B0 value.
            If mdTools.IsNotEmpty(rdAppClient.FieldData("216B0", Nothing).ValueString) Then
                Dim oSQLCPChange As New clSQLQueryNew(xtbl.LO.Table)
                oSQLCPChange.Where.AddSimplePart("9C002", rdAppClient.FieldData("216B0", Nothing).ValueString)
                oSQLCPChange.Where.AddSimplePart("9C001", "B0")
                oSQLCPChange.Where.Parts.Add(wcBy9C903)

                Dim oCPFltr As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                For Each strField In GetChangeReportCoreDataFieldsToCheck("B0")
                    oCPFltr.AddSimplePart("9C004", "%" & strField & "%", enClause_Operator.Clause_Like)
                Next
                oSQLCPChange.Where.Parts.Add(oCPFltr)

                'Kontoänderungsmeldung
                If oSQLCPChange.GetRowDataList(DataBlock).Count > 0 Then
                    Return True
                End If
            End If
        Else
            Return False
        End If

    End Function

    <TableID("Q0")>
    Partial Public Class clInvV_1039x
        Inherits clRowObjectsBase

        ''' <summary>
        ''' 01 char DN 0501 Dateinutzung Meldungen (Siehe Feldschlüssel) ‚Normale Meldung´
        ''' </summary>
        <FieldID("Q0501")> Public Property MeldungTyp As String

        <FieldID("Q06P0")> Public Property PlanID As String
        <FieldID("Q06Q3")> Public Property MeldungsKopfID As String
        <FieldID("Q0813")> Public Property Erstmeldung As Boolean
        <FieldID("Q0206")> Public Property Aenderungsmeldung As Boolean
        <FieldID("Q0817")> Public Property Letztmeldung As Boolean
        <FieldID("Q0207")> Public Property GrundAenderungsmeldung As String
        <FieldID("Q0208")> Public Property GrundErstmeldung As String
        <FieldID("Q0209")> Public Property GesellschaftISIN As String
        <FieldID("Q0210")> Public Property GesellschaftName As String
        <FieldID("Q0211")> Public Property GesellschaftSitzland As String
        <FieldID("Q0815")> Public Property ParentFondsRelation As String
        <FieldID("Q0816")> Public Property ParentFondsISIN As String
        ''' <summary>
        ''' Set only by the constructor that takes a row, from that row's Q0500 value; the
        ''' parameterless constructor leaves it Nothing.
        ''' </summary>
        Public oFonds As clFonds
        <FieldID("Q0186")> Public Property KonzernInterneFNr As String
        <FieldID("Q0015")> Public Property MasterFeederStatus As String


        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                ' A Static local in an instance property is kept per instance, so the period is
                ' looked up once and later changes to MeldungsKopfID or Owner do not refresh it.
                Static zt As clCalcTerms = Nothing
                If zt Is Nothing Then
                    ' Reads the first Q3800 value of the MK header row identified by
                    ' MeldungsKopfID and Owner.
                    zt = New clCalcTerms(mdTypes.MakeText(clDataEngine.GetDom(DataBlock, "Q3800", enDOMFunction.DOMFirst, New clRowIdentifier(MeldungsKopfID, Owner, xtbl.MK.Table), True)), 0)
                End If
                Return zt
            End Get
        End Property

        <FieldID("Q0500")> Public Property Produkt As String
        ''' <summary>
        ''' Stays Nothing until Fill runs, then holds the structure rows together with their nested
        ''' positions and transactions.
        ''' </summary>
        Public arrAufbau As List(Of clRowData)

        Public Sub New()

        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
            oFonds = New clFonds(DataBlock, oRow.FieldData("Q0500", Nothing).ValueString)
        End Sub

        ''' <summary>
        ''' MeldungTyp, PlanID and Produkt must be set before this runs, because every query filters
        ''' on them.
        ''' </summary>
        Public Sub Fill()

            Using SQLAufbau As New clSQLQueryNew
                SQLAufbau.Fields.AddRange(xtbl.MA.Table.Fields)
                SQLAufbau.Where.AddSimplePart("Q16Q2", MeldungTyp)
                SQLAufbau.Where.AddSimplePart("Q1999", xtbl.MA.Table.DefaultOwner)

                Me.arrAufbau = SQLAufbau.GetRowDataList(DataBlock)
            End Using

            For Each rdAufbau In arrAufbau
                Using SQLPP As New clSQLQueryNew
                    SQLPP.Fields.AddRange(xtbl.PP.Table.Fields)
                    SQLPP.Fields.AddRange(xtbl.PN.Table.Fields)
                    SQLPP.Where.AddSimplePart("P26P0", PlanID)
                    ' A position must belong to the structure row's owner and share its Q16P5
                    ' value.
                    SQLPP.Where.AddSimplePart("P2999", rdAufbau.Owner)
                    SQLPP.Where.AddSimplePart("P16P5", rdAufbau.FieldData("Q16P5", Nothing).ValueString)
                    SQLPP.Where.AddSimplePart("P1999", Produkt)

                    rdAufbau.SubRows.AddRange(SQLPP.GetRowDataList(DataBlock))
                    For Each row In rdAufbau.SubRows
                        ' Every position uses the same cached delivery period when its
                        ' transactions are queried.
                        row.SubRows.AddRange(QueryTransactions(DataBlock, row, LieferungZeitraum))
                    Next
                End Using
            Next

        End Sub

        ''' <summary>
        ''' Selects BD rows whose 60661 equals the position's P1802 as an integer, whose owner
        ''' equals the position's owner, and whose 60005 date lies between the period's first and
        ''' last date.
        ''' </summary>
        Private Shared Function QueryTransactions(DataBlock As clDataBlock, rdPP As clRowData, ctPeriode As clCalcTerms) As List(Of clRowData)

            Using SQL As New clSQLQueryNew
                SQL.Fields.AddRange(xtbl.BD.Table.Fields)
                SQL.Where.AddSimplePart("60661", rdPP.FieldData("P1802", Nothing).ValueInteger)
                SQL.Where.AddSimplePart("60999", rdPP.Owner)
                SQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(New clRowData.clFieldData("60005", ctPeriode.FirstDate), New clRowData.clFieldData("60005", ctPeriode.LastDate)))

                Return SQL.GetRowDataList(DataBlock)
            End Using

        End Function

    End Class

    <TableID("Q3")>
    Public Class clInvV_10389
        Inherits clRowObjectsBase
        <FieldID("Q3801")> Public Property LieferungKommentar As String
        <FieldID("Q3903")> Public Property LieferungErstelltAm As Date


        <FieldID("Q3802")> Public Property LieferungTestMeldung As Boolean
        <FieldID("Q3800")> Public Property LieferungPeriode As String
        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                ' Unlike the Q0 class, this builds a new period object from LieferungPeriode on
                ' every access, so it follows changes to that property.
                Return New clCalcTerms(LieferungPeriode, 0)
            End Get

        End Property

        <FieldID("Q3803")> Public Property LieferungDateiNummer As Integer

        <FieldID("Q3811")> Public Property InstKontaktAnrede As String
        <FieldID("Q3812")> Public Property InstKontaktVorname As String
        <FieldID("Q3806")> Public Property InstKontaktName As String
        <FieldID("Q3807")> Public Property InstKontaktTel As String
        <FieldID("Q3809")> Public Property InstKontaktTelefax As String
        <FieldID("Q3808")> Public Property InstKontaktMail As String
        <FieldID("Q3805")> Public Property InstKontaktExtranetID As String
        <FieldID("Q3810")> Public Property InstKontaktAbteilung As String
        <FieldID("Q3834")> Public Property LieferungKorrekturMeldung As Boolean

        Public Overrides Sub SetDefaults()
            ' Stamps the creation time with the local clock.
            LieferungErstelltAm = Now
        End Sub

        Public Sub New()

        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub


    End Class


End Class
