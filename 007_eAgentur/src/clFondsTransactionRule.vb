''' <summary>
''' Represents one transfer rule stored as a row, and applies that rule to the source rows it
''' covers. GetAffectedTransferTable picks one source table from whichever rule fields are filled.
''' GetAffectedDataQuery builds the SELECT for that table's rows that carry the rule's transfer
''' type. ApplyRuleForNotTransferedData counts those rows for the progress bar and then passes each
''' one to ApplyRuleForNotTransferedItem, which hands the row to the trigger that matches its table
''' ID. The optional flag is passed through both query calls and decides whether rows that already
''' have follow-up rows are left out.
''' </summary>
<TableID("G2")>
Public Class clFondsTransactionRule
    Inherits clRowObjectsBase

    Sub New()
    End Sub
    Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)
    End Sub
    Sub New(oDatablock As clDataBlock, rd As clRowData)
        MyBase.New(oDatablock, rd)
    End Sub

    <FieldID("G2661")> Public Property Account As Int32
    <FieldID("G2800")> Public Property ContraAccount As Int32
    <FieldID("G2801")> Public Property TransactionText As String
    <FieldID("G2804")> Public Property Aggregated As Boolean
    <FieldID("G2802")> Public Property Multiplikator As [Decimal]
    <FieldID("G2803")> Public Property VAT As Int32?
    <FieldID("G266U")> Public Property TransferType As String
    <FieldID("G2805")> Public Property TransferBeleg As clUebertragung.enTransferDate
    <FieldID("G2806")> Public Property TransferValuta As clUebertragung.enTransferDate
    <FieldID("G2807")> Public Property BookOut As Boolean
    <FieldID("G2809")> Public Property BookIn As Boolean
    <FieldID("G2808")> Public Property FCFill As Boolean

    <FieldID("G2361")> Public Property ContraAccount2 As Int32
    <FieldID("G268C")> Public Property ShareType As String
    <FieldID("G26G1")> Public Property ValueType As String
    <FieldID("G23G1")> Public Property ValueType2 As String
    <FieldID("G2633")> Public Property ProvType As String

    ''' <summary>
    ''' The checks run in a fixed order and the first match wins, so one rule maps to at most one
    ''' table. Example: TransferType "X", ValueType empty, Account 0 and ShareType "S" skips the
    ''' first two checks and returns the AB table. An empty TransferType returns Nothing before any
    ''' other field is read.
    ''' </summary>
    Public Function GetAffectedTransferTable() As mdFieldmap.TableMap.Entry
        If IsEmpty(TransferType) Then
            Return Nothing
        End If

        If IsNotEmpty(ValueType) Then
            Return xtbl.WE.Table
        End If

        If Account > 0 Then
            Return xtbl.BD.Table
        End If

        If IsNotEmpty(ShareType) Then
            Return xtbl.AB.Table
        End If

        If IsNotEmpty(ProvType) Then
            Return xtbl.PV.Table
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Ermittle die Daten die von dieser Regel betroffen sind
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAffectedDataQuery(Optional bOnlyNotTransferedItems As Boolean = True) As clSQLQueryNew
        ' Without a table there is nothing to query, so callers get Nothing rather than an empty
        ' query.
        Dim oTbl As mdFieldmap.TableMap.Entry = GetAffectedTransferTable()
        If oTbl Is Nothing Then
            Return Nothing
        End If

        Dim oQuery As New clSQLQueryNew(oTbl, enSqlFlags.None)
        oQuery.Fields.AddRange(oTbl.Fields)

        ' Both joins are inner joins, so a source row without matching rows in the joined tables
        ' never appears in the result.
        oQuery.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
        oQuery.From.AddTable(xtbl.UT.Table,
                                JOIN_TYPE.INNER_JOIN,
                                New mdFieldmap.JoinMapEntry("20", "6T", "20000", "6T620", "20999", "6T999", Nothing, True, False, False, True, False, False))

        oQuery.Where.AddSimplePart("6T66U", TransferType)
        ' Rows qualify only when the joined field 6T66U equals this rule's TransferType and 6T804
        ' is null.
        oQuery.Where.AddSimplePart("6T804", Nothing, enClause_Operator.Clause_IS)

        Select Case oTbl.TableID 'Struktur der Regel: Zuerst abbilungen von Beleg- und Valutawerten, dann für Velagskondition dann für Sachenkonditionen und dann für Provisionen
            Case "G0"
                oQuery.Where.AddSimplePart("G06G1", ValueType)
                If bOnlyNotTransferedItems Then
                    ' The subquery keeps only rows that no other row of the same table and owner
                    ' names as its parent, so values that already have a derived row are left out.
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(SELECT COUNT(*) FROM Fonds_WE_Werte WE WHERE WE.WE_ParentID = Fonds_WE_Werte.WE_ID AND WE.WE_Owner = Fonds_WE_Werte.WE_Owner) = 0"))
                End If
            Case "60"
                ' The rule's Account may sit in either of two fields, so the two conditions are
                ' grouped under OR and then added to the outer WHERE as one part.
                Dim f As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                f.AddSimplePart("60661", Account)
                f.AddSimplePart("60008", Account)
                oQuery.Where.Parts.Add(f)
                If bOnlyNotTransferedItems Then
                    ' Here a row counts as not yet transferred only if field 60814 is empty or
                    ' null and no other booking of the same owner points to it through
                    ' BD_SourceID.
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("60814"))
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(SELECT COUNT(*) FROM Fonds_BD_Buchungsdaten BD WHERE BD.BD_SourceID = Fonds_BD_Buchungsdaten.BD_ID AND BD.BD_Owner = Fonds_BD_Buchungsdaten.BD_Owner) = 0"))
                End If
            Case "8A"
                oQuery.Where.AddSimplePart("8A68C", ShareType)
                If bOnlyNotTransferedItems Then
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(SELECT COUNT(*) FROM Fonds_AB_AnteilsBuchungen AB WHERE AB.AB_ParentID = Fonds_AB_AnteilsBuchungen.AB_ID AND AB.AB_Owner = Fonds_AB_AnteilsBuchungen.AB_Owner) = 0"))
                End If
            Case "30"
                oQuery.Where.AddSimplePart("30633", ProvType)
                If bOnlyNotTransferedItems Then
                    ' Provisions are linked through PV_PreviousID to PV_ProvisionsID rather than a
                    ' parent ID, again within the same owner.
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(SELECT COUNT(*) FROM Agentur_PV_Provision PV WHERE PV.PV_PreviousID = Agentur_PV_Provision.PV_ProvisionsID AND PV.PV_Owner = Agentur_PV_Provision.PV_Owner) = 0"))
                End If
        End Select

        ' The joins can repeat a source row, and DISTINCT collapses those repeats so each row is
        ' counted and processed once.
        oQuery.Distinct = True

        Return oQuery
    End Function

    ''' <summary>
    ''' Gilt diese Regel für die Daten oder sind keine nicht übertragenen Daten davon betroffen
    ''' </summary>
    ''' <returns></returns>
    Public Function ApplyRuleForNotTransferedData(oDatablock As clDataBlock, oProgress As clProgressCallback, Optional bOnlyNotTransferedItems As Boolean = True) As Integer
        Dim oTbl = GetAffectedTransferTable()
        Dim oQuery = GetAffectedDataQuery(bOnlyNotTransferedItems)

        ' For counting, the field list is replaced by a fixed pair, and the full SQL is wrapped as
        ' a subquery so that COUNT(*) counts the distinct rows.
        oQuery.Fields.Clear()
        oQuery.Fields.AddRange({"60000", "60999"})

        Dim nRowCount = oDatablock.GetDataEngine.GetIntFromQuery($"SELECT COUNT(*) FROM (
{oQuery.GetSQL}
)tmp")

        ' The count is added to ProgressMax instead of assigned to it, so several rules can share
        ' one progress callback.
        oProgress.ProgressMax += nRowCount
        ' The query is built again because the field list was cleared above. The rows it returns
        ' then carry the key and owner fields needed to identify each item.
        oQuery = GetAffectedDataQuery(bOnlyNotTransferedItems)
        oQuery.Fields.Add(oTbl.KeyField)
        oQuery.Fields.Add(oTbl.OwnerField)
        Dim nTransferedCount = 0
        Dim nCheckedCount = 0
        For Each oRd As clRowData In oQuery.GetRowDataList(oDatablock)
            nCheckedCount += 1
            ' Only every tenth row updates the status text, for example at 10/250 and 20/250. The
            ' other rows just advance the bar.
            If nCheckedCount Mod 10 = 0 Then
                oProgress.Increment(1, _TF("Wende Übertragungsregel für Objekt ({0}/{1}) an", nCheckedCount, nRowCount))
            Else
                oProgress.Increment(1)
            End If
            ' A user cancel ends the loop at once, and the rows handled so far stay counted in the
            ' return value.
            If oProgress.UserTerminated Then
                Exit For
            End If
            If ApplyRuleForNotTransferedItem(oDatablock, oRd) Then
                nTransferedCount += 1
            End If
        Next

        ' Rows that were checked but produced no new data do not raise this count.
        Return nTransferedCount
    End Function


    ''' <summary>
    '''  Gilt diese Regel für das Objekt oder ist das Objekt bereits übertragen worden (Gibt neue Zeilen zurück)
    ''' </summary>
    ''' <returns></returns>
    Public Function ApplyRuleForNotTransferedItem(oDataBlock As clDataBlock, oItemIdentifier As clRowIdentifier) As Boolean
        ' With no identifier there is nothing to transfer, so the method reports False.
        If oItemIdentifier Is Nothing Then
            Return False
        End If

        Dim rd As clRowData
        ' Rows that already come from the query are used directly, and only a bare identifier
        ' costs an extra lookup.
        If TypeOf oItemIdentifier Is clRowData Then
            rd = DirectCast(oItemIdentifier, clRowData)
        Else
            rd = oDataBlock.QueryRow(oItemIdentifier)
        End If

        Dim oNewData As IEnumerable(Of clRowData) = Nothing

        ' A table ID that matches none of the cases leaves oNewData as Nothing, so the item
        ' reports False.
        Select Case rd.TableID
            Case "G0"
                'übertrage WE-Wert
                oNewData = clDataChangeEvent_Uebertragung.TriggerRuleForFondsValue(oDataBlock, rd, True, Me)
            Case "60"
                'übertrage Buchung
                oNewData = clDataChangeEvent_Uebertragung.TriggerRuleForFondsTransaction(oDataBlock, rd, True, Me)
            Case "8A"
                'übertrage Share Buchung
                oNewData = clDataChangeEvent_Uebertragung.TriggerRuleForShareTransaction(oDataBlock, rd, True, Me)
            Case "30"
                oNewData = clDataChangeEvent_Uebertragung.TriggerRuleForProvision(oDataBlock, rd, Me)
        End Select

        If oNewData Is Nothing Then
            Return False
        End If

        ' True only when the trigger returned at least one new row. An empty result counts the
        ' same as Nothing.
        Return oNewData.Any
    End Function


End Class
