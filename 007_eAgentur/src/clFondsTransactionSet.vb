' Reads, creates, updates and deletes transaction-set header rows (table "6A") and the rows in
' other tables that point at a set through its number and owner. The static lookups fetch a header
' either by number and owner or by owner, user, day and type. StoreTransactionSet and
' UpdateTransactionSet fill the header's counts and sums, either from caller values or from
' aggregate queries over the 60 and G0 rows. GetNextTransactionSetNumber picks a number above
' every table that stores one. Deletion starts in the shared DeleteTransactionSet, which asks the
' user what to remove and then calls the instance DeleteTransactionSet; that method collects the
' linked rows through TransactionIDs, clears back-references and deletes the chosen rows inside
' one database transaction. The DataBlock's CurrentTransactionInfo is replaced during a delete and
' restored in the Finally block.
Imports eAgentur.Fonds
Imports System.Runtime.CompilerServices
Imports eAgentur.Net.Tools
Imports Veldevik.Syntax

Imports System.Data.Common

''' <summary>
''' A row object over table 6A. The FieldID attributes bind each property to its column, and a set
''' is located by its Number (6A800) together with its Owner (6A999).
''' </summary>
Public Class clFondsTransactionSet
    Inherits clRowObjectsBase

#Region "Enums"
    ''' <summary>
    ''' The values are cast to Integer, stored in 6A801 and used as a query filter in
    ''' GetTransactionSet, so an existing member must keep its number.
    ''' </summary>
    Public Enum enTransactionSetType
        enBatch = 1
        enFondsGebuehren = 10
        enGewinnVerteilung = 11
        enVerzinsung = 12
        enEntnahme = 13
        enForderungen = 14
        enAnteilskauf = 15
        enInvestorFeeCredit = 17
        enProvision = 18
        enDueDateRun = 19
    End Enum

#End Region

    ''' <summary>
    ''' Every FieldID of this class starts with this table ID.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "6A"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Number is cleared here, and most instance methods filter linked rows by Number, so it has to
    ''' be assigned before the object is used for queries or saving.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strOwner As String, strUser As String, dDate As Date, nType As enTransactionSetType)
        MyBase.New(oDataBlock)

        Me.CreatedDate = dDate
        Me.CreatedUser = strUser
        Me.Owner = strOwner
        Type = nType
        Number = Nothing
    End Sub

    ''' <summary>
    ''' Finds the header in two steps. First the key column 6A000 of the first row matching number
    ''' and owner is read. Then that key, combined with the owner, loads the full TR row. Returns
    ''' Nothing when no header exists.
    ''' </summary>
    Public Shared Function GetTransactionSet(oDataBlock As clDataBlock,
                                      nTransaction As Integer,
                                      strOwner As String) As clFondsTransactionSet

        ' The set number is passed as text because WhereCollectionFactory takes string pairs.
        Dim strSetKey As String = MakeText(oDataBlock.GetDom("6A000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory({({"6A800", nTransaction.ToString}), ({"6A999", strOwner})}), Nothing))

        If String.IsNullOrEmpty(strSetKey) Then
            Return Nothing
        Else
            Dim rdTR As clRowData = oDataBlock.GetRow(New clRowIdentifier(strSetKey,
                                                                         strOwner,
                                                                         xtbl.TR.Table),
                                                     True, False)

            Return New clFondsTransactionSet(oDataBlock, rdTR)
        End If
    End Function

    ''' <summary>
    ''' Finds a header by owner, creating user, type and creation day, and wraps the first matching
    ''' row. No sort is passed, so when several sets match, the first row the engine returns wins.
    ''' Returns Nothing when nothing matches.
    ''' </summary>
    Public Shared Function GetTransactionSet(oDataBlock As clDataBlock, strOwner As String, strUser As String, dDate As Date, nType As enTransactionSetType) As clFondsTransactionSet
        Dim tmZT As TableMap.Entry = xtbl.TR.Table

        Dim flDomein1Attributes As New clSQLQueryNew.clFieldList
        flDomein1Attributes.AddRange(tmZT.Fields)

        Dim whClause As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        whClause.AddSimplePart(New clRowData.clFieldData(tmZT.OwnerField, strOwner))
        whClause.AddSimplePart(New clRowData.clFieldData(tmZT.CreatedUserField, strUser))
        ' The range covers the whole calendar day of dDate, whatever time dDate carries. For
        ' example, 14:30 on a given day gives a range from 00:00:00 to 23:59:59 of that day.
        whClause.Parts.Add(New clSQLQueryNew.clConditionBetween(New clRowData.clFieldData(tmZT.CreatedField, dDate.Date),
                                                               New clRowData.clFieldData(tmZT.CreatedField, dDate.Date.AddDays(1).AddSeconds(-1))))
        ' The enum is compared as its Integer value, matching how Type is stored.
        whClause.AddSimplePart(New clRowData.clFieldData(oDataBlock.FieldMap("6A801"), CInt(nType)))

        Dim zts As List(Of clRowData) = oDataBlock.GetDataEngine.GetListNew(tmZT, Nothing, flDomein1Attributes, Nothing, whClause, Nothing, -1, 0, False).Rows
        If zts Is Nothing OrElse zts.Count = 0 Then
            Return Nothing
        End If

        Return New clFondsTransactionSet(oDataBlock, zts(0))
    End Function

    <FieldID("6A800")>
    Public Property Number() As Integer?
    <FieldID("6A801")>
    Public Property Type() As Integer?
    ''' <summary>
    ''' Set to today's date by DeleteTransactionSet when all linked rows were deleted but the header
    ''' row was kept.
    ''' </summary>
    <FieldID("6A806")>
    Public Property DeletedDate() As Date?
    ''' <summary>
    ''' TransactionCount and TransactionSum describe the 60 rows of the set, and ValueCount and
    ''' ValueSum describe the G0 rows. UpdateTransactionSet fills all four.
    ''' </summary>
    <FieldID("6A803")>
    Public Property TransactionCount() As Integer?
    <FieldID("6A804")>
    Public Property TransactionSum() As Decimal?
    <FieldID("6A808")>
    Public Property ValueCount() As Integer?
    <FieldID("6A809")>
    Public Property ValueSum() As Decimal?
    <FieldID("6A807")>
    Public Property CalcTerm As String
    <FieldID("6A66F")>
    Public Property CalcProfile As String
    <FieldID("6A810")>
    Public Property Name As String
    <FieldID("6A811")>
    Public Property Description() As String
    <FieldID("6A903")>
    Public Property CreatedDate() As Date
    <FieldID("6A904")>
    Public Property CreatedUser() As String


    ''' <summary>
    ''' Deletes the rows linked to this set inside one database transaction. With no strLimitTable,
    ''' all linked rows are deleted. Otherwise only rows of that table ID are deleted, and "60" also
    ''' takes "6M" rows. Returns True only when the rows in scope were all the linked rows. Returns
    ''' False after a rollback when the user cancels or an exception occurs.
    ''' </summary>
    Public Function DeleteTransactionSet(Optional oProgress As clProgressCallback = Nothing, Optional strLimitTable As String = Nothing) As Boolean
        ' Kept so that the Finally block can put the caller's value back on every exit path,
        ' including the early Return False.
        Dim curCurrentTransactionInfo As Object = DataBlock.CurrentTransactionInfo

        Try
            DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)

            'using the User choice inside the function is to principle wrong, but since there is no choice/caption/image option implemented we accept this coupling
            If DataBlock.CurrentTransactionInfo Is Nothing Then
                ' An info object is created only when none is active and Number has a value; an
                ' outer caller's info stays in effect.
                If Number.HasValue = True Then
                    DataBlock.CurrentTransactionInfo = New clDataEngine.clDeleteFondsTransactionSetTransactionInfo(Identifier, Number.Value)
                End If
            End If

            ' Alle zur Transaktion gehörenden Daten zu erst löschen
            Dim rdTransKeys As List(Of clRowData) = TransactionIDs()

            ' The full list is kept separately because its count is compared with the filtered
            ' list to decide whether the whole set goes.
            Dim rdTransKeysToDelete As New List(Of clRowData)
            If String.IsNullOrEmpty(strLimitTable) Then
                rdTransKeysToDelete = rdTransKeys

            ElseIf strLimitTable = "60" Then
                ' The "6M" rows come from the OP/BD join in TransactionIDs and are removed
                ' together with the 60 rows.
                rdTransKeysToDelete = rdTransKeys.FindAll(Function(rd) (rd.TableID = strLimitTable OrElse rd.TableID = "6M"))

            Else
                rdTransKeysToDelete = rdTransKeys.FindAll(Function(rd) rd.TableID = strLimitTable)
            End If

            'When transactions are positng off then look from deletion if the transaction was 'paid' 
            If strLimitTable = "65" Then
                Dim bulkSaveSBOP As New clRowObjectsBulk
                rdTransKeysToDelete.ForEach(
                    Sub(oSBRow)
                        DeleteSBOP(bulkSaveSBOP, oSBRow.Identifier)
                    End Sub)
                bulkSaveSBOP.Save(DataBlock, Nothing, Nothing, True, Nothing)
            End If

            If oProgress IsNot Nothing Then
                oProgress.SetProgress(0, _TF("Löschen von Transaktion {0} / {1}.", Number.ToString, Owner))
            End If

            ' Keys of the 60 rows in scope; they drive the check for later sets that share a 606G0
            ' value.
            Dim rdTransKeysBDToDeleteOP As New List(Of String)(rdTransKeysToDelete.Where(Function(rd) rd.TableID = "60").ToList.Select(Function(rdBD) rdBD.Key))

            Dim rdNonCancelableTransKeysBD As New List(Of clRowData)

            ' sqlTransfer selects the non-empty 606G0 values of the 60 rows about to be deleted.
            ' sqlTransactionAfter finds 60 rows of the same owner in sets with a higher number
            ' that carry one of those values. Those rows are the ones reported to the user.
            If rdTransKeysBDToDeleteOP.Count > 0 Then
                'Check for transaction thta transfer values from one to the other contract
                Dim sqlTransfer As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
                sqlTransfer.Fields.Add("606G0")
                sqlTransfer.Where.AddSimplePart("60999", Owner)
                sqlTransfer.Where.AddSimplePart("60006", Number)
                sqlTransfer.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clConditionEmptyOrNull("606G0").GetSQL))
                sqlTransfer.Where.Parts.Add(New clSQLQueryNew.clConditionIn("60000", rdTransKeysBDToDeleteOP.ToArray))

                Dim sqlTransactionAfter As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
                sqlTransactionAfter.Where.AddSimplePart("60999", Owner)
                sqlTransactionAfter.Where.AddSimplePart("60006", Number.Value, enClause_Operator.Clause_GreaterThan)
                sqlTransactionAfter.Where.AddSimpleInPart("606G0", sqlTransfer)

                rdNonCancelableTransKeysBD = sqlTransactionAfter.GetRowDataList(DataBlock)

            End If

            If rdNonCancelableTransKeysBD.Count > 0 Then
                ' The user gets two buttons. 1000 deletes the later rows first and continues. Any
                ' other result rolls back and returns False. The text explains that these are
                ' mostly transfer bookings between contracts and that they are deleted first.
                If mdTools.ShowInfo(oProgress?.Parent, _T("", Nothing), _T("", Nothing),
                                    _TF("Dabei handelt es sich meist um Übertragungsbuchungen bei der Übertragung von Verträgen. Diese werden vor dem Löschen der Buchungen dieser Transaktion gelöscht." & vbCrLf &
                                        "Es sind {0} Buchungen betroffen", rdNonCancelableTransKeysBD.Count),
                                    Nothing,
                                    {_T("", Nothing) & "|1000", _T("", Nothing) & "|2000"},
                                    TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
                    ' The later rows are registered on the active delete info before they are
                    ' deleted. The cast assumes the info object is the delete info set above.
                    CType(DataBlock.CurrentTransactionInfo, clDataEngine.clDeleteFondsTransactionSetTransactionInfo).AddAdditionalTransactionsForDelete(rdNonCancelableTransKeysBD.ToArray)
                    clDataEngine.DeleteData(DataBlock, oProgress, rdNonCancelableTransKeysBD.ToArray, True, Nothing, Nothing)
                Else
                    DataBlock.ExecLayer.RollbackTransIfTransRunning()
                    Return False
                End If
            End If

            ' For example, 12 linked rows with limit "G0" matching 5 gives 5 ≠ 12, so the result
            ' is False. No limit gives 12 = 12, so the result is True.
            Dim bWholeSetGetsDeleted As Boolean = rdTransKeysToDelete.Count = rdTransKeys.Count

            ' For full and partial deletes alike, ZT rows pointing at this number lose both 6R66A
            ' and 6R660 in one bulk save.
            If Number.HasValue Then
                Dim sqlZT As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
                sqlZT.Where.AddSimplePart("6R66A", Number.Value)
                sqlZT.Where.AddSimplePart("6R999", Owner)

                Dim bulkSave As New clRowObjectsBulk

                For Each rd As clRowData In sqlZT.GetRowDataList(DataBlock)
                    rd.SetFieldData("6R66A", Nothing, False)
                    rd.SetFieldData("6R660", Nothing, False)
                    rd.SaveBulk(bulkSave)
                Next
                bulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)
            End If

            ' Only when no linked rows exist at all are the BR and UT references cleared and the
            ' header row deleted. Otherwise the chosen rows are deleted and the header stays.
            If rdTransKeys.Count = 0 Then
                ' Set wird komplett gelöscht
                If Number.HasValue Then
                    Dim sqlBR As New clSQLQueryNew(xtbl.BR.Table, enSqlFlags.None)
                    sqlBR.Where.AddSimplePart("6I999", Owner)
                    sqlBR.Where.AddSimplePart("6I66A", Number.Value)

                    ' One bulk collects both the BR and the UT updates, so they are saved
                    ' together.
                    Dim bulkSave As New clRowObjectsBulk

                    For Each rd As clRowData In sqlBR.GetRowDataList(DataBlock)
                        rd.SetFieldData("6I66A", Nothing, False)
                        rd.SaveBulk(bulkSave)
                    Next

                    Dim sqlUT As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
                    sqlUT.Where.AddSimplePart("6T66A", Number)
                    sqlUT.Where.AddSimplePart("6T999", Owner)

                    For Each rd As clRowData In sqlUT.GetRowDataList(DataBlock)
                        rd.SetFieldData("6T66A", Nothing, False)
                        rd.SaveBulk(bulkSave)
                    Next

                    bulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)
                End If

                Me.Delete()

            Else
                ' Nur einen Teil löschen
                clDataEngine.DeleteData(DataBlock, oProgress, rdTransKeysToDelete.ToArray, True, Nothing, Nothing)

                ' The header is kept but stamped with today's date once every linked row has gone.
                If bWholeSetGetsDeleted Then
                    ' Alles gelöscht:
                    DeletedDate = Date.Now.Date
                    Save()
                End If
            End If

            ' Committed only after all deletes and reference updates succeeded.
            DataBlock.ExecLayer.CommitTrans()

            Return bWholeSetGetsDeleted

        Catch ex As Exception
            ' Any failure in the steps above rolls back the whole delete, shows the error and
            ' returns False.
            DataBlock.ExecLayer.RollbackTransIfTransRunning()
            ShowError(ex, Nothing, True)
            Return False
        Finally
            DataBlock.CurrentTransactionInfo = curCurrentTransactionInfo
        End Try
    End Function

    ''' <summary>
    ''' Detaches 60 rows from one SB row. Every 60 row whose 60665 holds the SB key gets 60665
    ''' cleared. The OP row named in the 60 row's 6066M is handed to clOpos.DeleteOPZK. SendBD makes
    ''' sure each OP key is handled once, even when several 60 rows point at it. When DeleteOPZK
    ''' returns False, an info message shows the 6M803 percentage, the value, the currency and the
    ''' contract numbers taken from the SB row.
    ''' </summary>
    Private Sub DeleteSBOP(oBulkSave As clRowObjectsBulk, oSBIdentifier As clRowIdentifier)
        '3) Zweckbankverbindung löschen: Zwischen BD und OP nicht die Referenz löschen
        Dim sqlBD As New clSQLQueryNew(enSqlFlags.None)
        sqlBD.From.Table = xtbl.BD.Table
        sqlBD.Where.AddSimplePart("60665", oSBIdentifier.Key)
        sqlBD.Where.AddSimplePart("60999", oSBIdentifier.Owner)
        Dim SendBD As New List(Of String)
        ' The rows are read as a DataTable and then wrapped in clRowData, so that the updates can
        ' be queued into the caller's bulk.
        For Each rdr As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(sqlBD.GetSQL, True, Nothing, -1).Rows
            With New clRowData(rdr)
                .SetFieldData("60665", Nothing, False)
                .SaveBulk(oBulkSave)

                If IsNotEmpty(.FieldData("6066M", Nothing).ValueString) Then
                    If Not SendBD.Contains(.FieldData("6066M", Nothing).ValueString) Then
                        SendBD.Add(.FieldData("6066M", Nothing).ValueString)
                        Dim opBD As clRowData = DataBlock.QueryRow(New clRowIdentifier(.FieldData("6066M", Nothing).ValueString,
                                                                                       .Owner, xtbl.OP.Table), False)

                        If Not clOpos.DeleteOPZK(oBulkSave, opBD) Then
                            ' Built from the SB row only to fill the message with value, currency
                            ' and contract numbers.
                            Dim BinRef As New clSollTransaction(DataBlock, DataBlock.QueryRow(oSBIdentifier, False))

                            ShowInfo(_T("", Nothing),
                                         _TFKey("Die Verknüpfung zum Zweckkonto mit {0:N2}% / {1:N2}{2} aus dem Vertrag {3} kann nicht gelöst werden. Die Zweckkontoverbindung wird auch bei der nächsten Auszahlung benutzt.",
                                                "Die Verknüpfung zum Zweckkonto mit {0:N2}% / {1:N2}{2} aus dem Vertrag {3} kann nicht gelöst werden. Die Zweckkontoverbindung wird auch bei der nächsten Auszahlung benutzt." &
                                                       " Falls Sie ein neues Bankkonto erfassen möchten, können Sie die Bankverbindung in der entsprechenden Zweckbankverbindung verändern.",
                                                opBD.FieldData("6M803", Nothing).ValueDecimal,
                                                BinRef.TransactionValue,
                                                BinRef.TransactionCurrency,
                                                MakeText(BinRef.BeteiligungsNr) & "/" & MakeText(BinRef.VertragsNr)))
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Counts the 60000 keys of the 60 rows with this owner whose 60006 equals the set number.
    ''' </summary>
    Public Function QueryTransactionCount() As Integer
        Return MakeInt(DataBlock.GetDom("60000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({({"60999", Owner}),
                                                                                                      ({"60006", Number.ToString})}), 0))
    End Function

    ''' <summary>
    ''' Sums 60004 over the same 60 rows that QueryTransactionCount counts.
    ''' </summary>
    Public Function QueryTransactionSum() As Decimal
        Return MakeDecimal(DataBlock.GetDom("60004", enDOMFunction.DOMSum, clDataEngine.WhereCollectionFactory({({"60999", Owner}),
                                                                                                       ({"60006", Number.ToString})}), 0), Nothing)
    End Function

    ''' <summary>
    ''' Counts the G0 rows of this owner whose G066A equals the set number.
    ''' </summary>
    Public Function QueryValueCount() As Integer
        Return MakeInt(DataBlock.GetDom("G0000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({({"G0999", Owner}),
                                                                                                      ({"G066A", Number.ToString})}), 0))
    End Function

    ''' <summary>
    ''' Sums G0801 over the same G0 rows that QueryValueCount counts.
    ''' </summary>
    Public Function QueryValueSum() As Decimal
        Return MakeDecimal(DataBlock.GetDom("G0801", enDOMFunction.DOMSum, clDataEngine.WhereCollectionFactory({({"G0999", Owner}),
                                                                                                       ({"G066A", Number.ToString})}), 0), Nothing)
    End Function


    ''' <summary>
    ''' Both modes count the set's 60 rows with an extra 60801 condition whose value, 1031 or 7, is
    ''' passed to the data engine as written. With the flag set, any matching row gives True.
    ''' Without it, the result is True only when no row matches.
    ''' </summary>
    Public Function IsJournaled(Optional bAlsoPartiallyJournaled As Boolean = False) As Boolean
        If bAlsoPartiallyJournaled Then
            Return MakeBool(DataBlock.GetDom("60000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({({"60999", Owner}),
                                                                                                          ({"60006", Number.ToString}),
                                                                                                          ({"60801", Nothing, CStr(1031)})}), 0))
        Else
            Return Not MakeBool(DataBlock.GetDom("60000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({({"60999", Owner}),
                                                                                                          ({"60006", Number.ToString}),
                                                                                                          ({"60801", Nothing, CStr(7)})}), 0))
        End If
    End Function

    ''' <summary>
    ''' Collects every row linked to this set as row data: the 60 rows (with 60665), the G0 rows,
    ''' the 8A rows, the I3 rows when the field map has I366A, the 6M rows reached through the OP/BD
    ''' join, and one SB identifier per 60 row with a 60665 value. Each GetList reads at most 100000
    ''' rows. The list feeds the delete scope and the per-table choices in the delete dialog.
    ''' </summary>
    Private Function TransactionIDs() As List(Of clRowData)
        Dim whClause As New Microsoft.VisualBasic.Collection From {
            {New Object() {"60006", Number}, Nothing},
            {New Object() {"60999", Owner}, Nothing}
        }

        Dim bdTransaction As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetList(DataBlock,
                                                                                          {"60000",
                                                                                           "60999",
                                                                                           "60665"},
                                                                                          Nothing,
                                                                                          "",
                                                                                          100000,
                                                                                          True,
                                                                                          False,
                                                                                          whClause,
                                                                                          Nothing,
                                                                                          Nothing,
                                                                                          0)

        Dim whClause6GV As New Microsoft.VisualBasic.Collection From {
            {New Object() {"G066A", Number}, Nothing},
            {New Object() {"G0999", Owner}, Nothing}
        }

        Dim GVTransaction As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetList(DataBlock,
                                                                                          {"G0000",
                                                                                           "G0999"},
                                                                                          Nothing,
                                                                                          "",
                                                                                          100000,
                                                                                          True,
                                                                                          False,
                                                                                          whClause6GV,
                                                                                          Nothing,
                                                                                          Nothing,
                                                                                          0)

        Dim whClauseZealot As New Microsoft.VisualBasic.Collection From {
            {New Object() {"8A66A", Number}, Nothing},
            {New Object() {"8A999", Owner}, Nothing}
        }

        Dim ZETransaction As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetList(DataBlock,
                                                                                          {"8A000",
                                                                                           "8A999"},
                                                                                          Nothing,
                                                                                          "",
                                                                                          100000,
                                                                                          True,
                                                                                          False,
                                                                                          whClauseZealot,
                                                                                          Nothing,
                                                                                          Nothing,
                                                                                          0)

        Dim GEList As New List(Of clRowData)
        ' I3 rows are queried only when the field map contains I366A; otherwise GEList stays empty
        ' and adds nothing.
        If mdGlobals.FieldMap.ContainsKey("I366A") = True Then
            Dim whClauseGE As New Microsoft.VisualBasic.Collection From {
                {New Object() {"I366A", Number}, Nothing},
                {New Object() {"I3999", Owner}, Nothing}
            }

            Dim GETransaction As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetList(DataBlock,
                                                                                              {"I3000",
                                                                                               "I3999"},
                                                                                              Nothing,
                                                                                              "",
                                                                                              100000,
                                                                                              True,
                                                                                              False,
                                                                                              whClauseGE,
                                                                                              Nothing,
                                                                                              Nothing,
                                                                                              0)
            GEList.AddRange(GETransaction.Rows)
        End If

        'Get the ci and pi index on which the transaction was booked
        Dim sqlAutoSB As New clSQLQueryNew(xtbl.OP.Table, enSqlFlags.None)
        sqlAutoSB.Fields.Add("6M000")
        sqlAutoSB.Fields.Add("6M999")

        ' The OP and BD tables are inner-joined so that 6M rows can be filtered by the BD fields
        ' 60006 and 60999.
        sqlAutoSB.From.AddTable(xtbl.BD.Table, JOIN_TYPE.INNER_JOIN)

        sqlAutoSB.Where.AddSimplePart("60006", Me.Number)
        sqlAutoSB.Where.AddSimplePart("60999", Me.Owner)

        Dim rdAutoSBLines As List(Of clRowData) = sqlAutoSB.GetRowDataList(DataBlock)


        ' SB rows are not read from the database. An identifier-only row is built from each
        ' non-empty 60665 value, so several 60 rows with the same value give several entries.
        Dim bdOpTransactionBD = bdTransaction.Rows.Where(Function(rd) Not rd.FieldData("60665", Nothing).Empty).
            Select(Function(rd) New clRowData(New clRowIdentifier(rd.FieldData("60665", Nothing).ValueString, rd.Owner, xtbl.SB.Table)))

        Return Append({bdTransaction.Rows,
                           GVTransaction.Rows,
                           ZETransaction.Rows,
                           bdOpTransactionBD,
                           rdAutoSBLines,
                           GEList}).ToList()
    End Function

#Region "Transactions from transaction sets"
    ''' <summary>
    ''' Returns an empty list when Number has no value. Otherwise it reads every column of the set's
    ''' 60 rows through a data reader and wraps each row in a clFondsTransaction. The reader is
    ''' disposed by the Using block.
    ''' </summary>
    Public Function GetTransactions() As List(Of clFondsTransaction)
        Dim trList As New List(Of clFondsTransaction)

        If Number.HasValue Then
            Dim sqlBD As New clSQLQueryNew(enSqlFlags.None)
            sqlBD.From.Table = DataBlock.TableMap("60")

            sqlBD.Fields.AddRange(sqlBD.From.Table.Fields)

            sqlBD.Where.AddSimplePart(New clRowData.clFieldData("60006", Me.Number.Value))
            sqlBD.Where.AddSimplePart(New clRowData.clFieldData("60999", Me.Owner))

            Using dbdr As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(sqlBD, True, Nothing, True, True, -1)
                For Each rdBD In clRowData.RowListFromDataReader(xtbl.BD.Table, dbdr)
                    trList.Add(New clFondsTransaction(DataBlock, rdBD))
                Next
            End Using
        End If
        Return trList
    End Function


#End Region
#Region "TransactionSet"

    ' Deleting a TransactionSet
    Public Shared Function DeleteTransactionSet(oDataBlock As clDataBlock, nTransNr As Integer, strOwner As String, bAsk As Boolean, Optional Parent As clFormWrapper = Nothing) As Boolean

        ' Shows the hourglass for the whole delete. A number of zero or less returns False at
        ' once. When no header exists but G0 or 60 rows still carry the number, an error is shown
        ' and False is returned. When no header and no such rows exist, the case is logged and
        ' treated as success.
        Using mdHourglass.SetHourglass(Nothing)
            If nTransNr <= 0 Then
                Return False
            End If

            Dim zt As clFondsTransactionSet = GetTransactionSet(oDataBlock, nTransNr, strOwner)

            If zt Is Nothing Then
                Dim nGVCount As Integer = MakeInt(oDataBlock.GetDom("G0000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({({"G0999", strOwner}), ({"G066A", nTransNr.ToString})}), 0)) ' Wir löschen oft aus einer population
                Dim nBDCount As Integer = MakeInt(oDataBlock.GetDom("60000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({({"60999", strOwner}), ({"60006", nTransNr.ToString})}), 0)) ' Wir löschen oft aus einer population
                If nGVCount > 0 OrElse nBDCount > 0 Then
                    ShowError("Berechnung kann nicht gelöscht werden." & vbCrLf &
                              "Die Transaktion wurde nicht erstellt oder manuell gelöscht." & vbCrLf &
                              vbCrLf &
                              "Bitte kontaktieren sie die Fabrikam Kundenbetreuung.")
                    Return False
                End If
                ' Hier wurde anscheinend versucht, die nicht vorhandene Transaktion zu löschen:
                ' kontrollieren, ob das wirklich der Fall ist.
                LogError(NameOf(clFondsTransactionSet), "Transaction """ & nTransNr & """ was deleted but did not exist. Deletion was ""ok"" because no WE or BD was remaining.", Nothing)
                Return True
            End If

            Dim TransactionPrefix As String = String.Empty

            ' The dialog offers, in this order: delete everything, delete one table's rows per
            ' linked table ID, and cancel. Each choice id is IncAfter(Seq, 1) times 1000. Each
            ' Func returns True only for cancel, and a per-table choice stores its table ID in
            ' TransactionPrefix through the closure.
            If bAsk Then
                Dim taskChoices As New List(Of Tuple(Of Integer, String, Func(Of Object)))
                Dim Seq As Integer = 1

                taskChoices.Add(New Tuple(Of Integer, String, Func(Of Object))(IncAfter(Seq, 1) * 1000, "gesamte Transaktion löschen", Function() False))

                If zt IsNot Nothing Then
                    ' The linked rows are grouped by table ID and sorted, so the per-table choices
                    ' appear in table-ID order with a count for each.
                    Dim ids = zt.TransactionIDs().GroupBy(Function(rd) rd.TableID, Function(TableID, a) New With {TableID, .Rows = a}).OrderBy(Function(a) a.TableID)

                    For Each id In ids
                        ' G0 and 6M get no choice of their own; choosing "60" also removes the 6M
                        ' rows, as the label says.
                        If id.TableID <> "G0" AndAlso id.TableID <> "6M" Then
                            taskChoices.Add(New Tuple(Of Integer, String, Func(Of Object))(IncAfter(Seq, 1) * 1000, $"nur {mdGlobals.TableMap(id.TableID).FriendlyName}{If(id.TableID = "60", $" und zugehörige {xtbl.OP.Table.FriendlyName}", "")}{$" löschen ({id.Rows.Count:N0} Stück)"}",
                                                                                           Function()
                                                                                               TransactionPrefix = id.TableID
                                                                                               Return False
                                                                                           End Function))
                        End If
                    Next
                End If

                taskChoices.Add(New Tuple(Of Integer, String, Func(Of Object))(IncAfter(Seq, 1) * 1000, "Aktion abbrechen", Function() True))

                '#27808, #28812
                Dim cntEvents As Integer = 0
                Dim hint As String
                If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                    Dim SqlEvents = New clSQLQueryNew(xtbl.EE.Table, enSqlFlags.None)
                    SqlEvents.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7K000",
                                              clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount,
                                              ""))
                    SqlEvents.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(zt.Identifier, "7K802", "7K803", "7K801"))

                    cntEvents = oDataBlock.GetDataEngine.GetIntFromQuery(SqlEvents, False, Nothing)
                Else
                    Dim SqlEventsVD = New clSQLQueryNew(xtbl.VD.Table, enSqlFlags.None)
                    SqlEventsVD.Fields.Add(New clSQLQueryNew.clGroupFunctionField("28000",
                                              clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount,
                                              ""))
                    SqlEventsVD.Where.AddSimplePart("28812", zt.Number)
                    cntEvents = cntEvents + oDataBlock.GetDataEngine.GetIntFromQuery(SqlEventsVD, False, Nothing)

                    Dim SqlEventsPD = New clSQLQueryNew(xtbl.PD.Table, enSqlFlags.None)
                    SqlEventsPD.Fields.Add(New clSQLQueryNew.clGroupFunctionField("27000",
                                              clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount,
                                              ""))
                    SqlEventsPD.Where.AddSimplePart("27812", zt.Number)
                    cntEvents = cntEvents + oDataBlock.GetDataEngine.GetIntFromQuery(SqlEventsPD, False, Nothing)
                End If

                hint = ""
                If cntEvents > 0 Then
                    If cntEvents = 1 Then
                        hint = _T("", Nothing)
                    Else
                        hint = _TF("Achtung: Zu der Transaktion sind {0} Belege verknüpft. Diese werden beim löschen nicht mitgelöscht.", cntEvents)
                    End If
                End If

                Dim nResult As Integer = ShowInfo(Parent, _T("", Nothing), _TF("Wollen Sie wirklich die Transaktion {0} für Produkt {1} aus der Datenbank löschen ?", nTransNr, strOwner),
                                                  hint,
                                                  Nothing,
                                                  (From s In taskChoices Select s.Item2).ToArray,
                                                  TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                ' The dialog result is matched to a choice by its id. A result with no matching
                ' choice is treated like cancel.
                Dim op = taskChoices.FirstOrDefault(Function(o) o.Item1 = nResult)
                If op IsNot Nothing Then
                    If MakeBool(op.Item3()) Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

            Try

                If zt IsNot Nothing Then
                    ' The instance delete receives TransactionPrefix, which stays String.Empty
                    ' unless a per-table choice ran; String.IsNullOrEmpty in the instance method
                    ' then selects all rows.
                    Using progr As New clProgressCallback(1)

                        progr.Start()
                        progr.ShowDialog(Nothing)

                        If zt IsNot Nothing Then
                            If zt.DeleteTransactionSet(progr, TransactionPrefix) = False Then
                                Return False
                            End If
                        End If
                        ' A run stopped by the user returns False even if the instance delete
                        ' reported success.
                        If progr.UserTerminated Then 'Bei Abbruch immer durch das Formular den Datablock rollback setzen
                            Return False
                        End If
                    End Using
                    Return True
                End If

            Catch oEx As Exception
                ' The error is only shown; the method then falls through to Return False.
                ShowError(oEx, Nothing, True)
            End Try
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Creates a new header on the given DataBlock and fills it. The default -1 counts make
    ''' UpdateTransactionSet compute counts and sums by query.
    ''' </summary>
    Public Shared Function StoreTransactionSet(oDataBlock As clDataBlock, nTransNr As Integer, nTransType As enTransactionSetType, strOwner As String,
                                    Optional nTransCount As Integer = -1, Optional nTransAmount As Decimal = 0, Optional nValueCount As Integer = -1, Optional nValueAmount As Decimal = 0, Optional strName As String = Nothing, Optional strDesc As String = Nothing) As clFondsTransactionSet
        Dim zt As New clFondsTransactionSet(oDataBlock)

        Return zt.UpdateTransactionSet(nTransNr, nTransType, strOwner, nTransCount, nTransAmount, nValueCount, nValueAmount, strName, strDesc)
    End Function

    ''' <summary>
    ''' Overwrites owner, creation time and creating user, which comes from mdGlobals.User, on every
    ''' call. Name and description change only when non-empty values are passed. Number is assigned
    ''' before the Query calls, because they filter by it.
    ''' </summary>
    Public Function UpdateTransactionSet(nTransNr As Integer, nTransType As enTransactionSetType, strOwner As String,
                                         nTransCount As Integer, nTransAmount As Decimal, nValueCount As Integer, nValueAmount As Decimal, Optional strName As String = Nothing, Optional strDesc As String = Nothing) As clFondsTransactionSet

        Owner = strOwner
        CreatedDate = Date.Now
        CreatedUser = mdGlobals.User.UserID
        Number = nTransNr
        Type = nTransType
        If IsNotEmpty(strName) Then
            Name = strName
        End If
        If IsNotEmpty(strDesc) Then
            Description = strDesc
        End If

        ' A count of -1 selects the query path and ignores the amount. Any other count is stored
        ' as given, with the amount rounded by RoundKfmDec to 2 places.
        If nTransCount = -1 Then
            TransactionSum = QueryTransactionSum()
            TransactionCount = QueryTransactionCount()
        Else
            TransactionSum = RoundKfmDec(nTransAmount, 2)
            TransactionCount = nTransCount
        End If

        If nValueCount = -1 Then
            ValueSum = QueryValueSum()
            ValueCount = QueryValueCount()
        Else
            ValueSum = RoundKfmDec(nValueAmount, 2)
            ValueCount = nValueCount
        End If

        ' Saved only if at least one count is positive. When both are 0 or Nothing, the unsaved
        ' object is still returned.
        If TransactionCount > 0 OrElse ValueCount > 0 Then
            Save()
        End If

        Return Me
    End Function
#End Region

    ''' <summary>
    ''' The next number is one above the highest number found in any table that stores a set number:
    ''' 60006, 6A800, 8A66A, G066A, and I366A and P8804 when the field map has them. The empty where
    ''' collection means the maximum is taken across all owners.
    ''' </summary>
    Public Shared Function GetNextTransactionSetNumber(oDataBlock As clDataBlock) As Integer

        Dim Domein12Obj As New Microsoft.VisualBasic.Collection
        ' Static, so the last number handed out persists across calls in this process. Max then
        ' never goes below it even before anything is saved. For example, if the tables top out at
        ' 41 and the static holds 43, Max picks 43.
        Static nNextTrNr As Integer = 0

        Dim nHighestTrans As Integer = Max({nNextTrNr,
                                            MakeInt(oDataBlock.GetDom("60006", enDOMFunction.DOMMax, Domein12Obj, 0)),
                                            MakeInt(oDataBlock.GetDom("6A800", enDOMFunction.DOMMax, Domein12Obj, 0)),
                                            MakeInt(oDataBlock.GetDom("8A66A", enDOMFunction.DOMMax, Domein12Obj, 0)),
                                            MakeInt(oDataBlock.GetDom("G066A", enDOMFunction.DOMMax, Domein12Obj, 0)),
                                            MakeInt(If(oDataBlock.FieldMap.ContainsKey("I366A"), oDataBlock.GetDom("I366A", enDOMFunction.DOMMax, Domein12Obj, 0), 0)),
                                            MakeInt(If(oDataBlock.FieldMap.ContainsKey("P8804"), oDataBlock.GetDom("P8804", enDOMFunction.DOMMax, Domein12Obj, 0), 0))})

        nNextTrNr = Inc(nHighestTrans, 1)

        Return nNextTrNr

    End Function

    ''' <summary>
    ''' Reads the single highest 60809 value among the 60 rows of the given owners, using a
    ''' descending sort limited to one record, and adds 1.
    ''' </summary>
    Public Shared Function GetNextTransactionIndex(oDatablock As clDataBlock, arrOwner As String()) As Integer

        Dim sql As New clSQLQueryNew(enSqlFlags.None)
        sql.From.Table = xtbl.BD.Table
        sql.Fields.Add("60809")
        sql.MaxRecords = 1
        sql.Sort.Add("60809", False)

        sql.Where.Parts.Add(New clSQLQueryNew.clConditionIn("60999", arrOwner))

        Return oDatablock.DataEngine.GetIntFromQuery(sql.GetSQL, False, Nothing) + 1

    End Function

    ''' <summary>
    ''' Reads at most one TR row with this number and owner and returns whether one was found.
    ''' </summary>
    Public Shared Function TransactionExists(oDatablock As clDataBlock, nTransactionNumber As Integer, strOwner As String) As Boolean

        Dim sqlZT As New clSQLQueryNew(enSqlFlags.None)
        sqlZT.From.Table = xtbl.TR.Table
        sqlZT.MaxRecords = 1

        sqlZT.Where.AddSimplePart("6A800", nTransactionNumber)
        sqlZT.Where.AddSimplePart("6A999", strOwner)

        If sqlZT.GetRows(oDatablock).Count > 0 Then
            Return True
        End If

        Return False
    End Function
End Class
