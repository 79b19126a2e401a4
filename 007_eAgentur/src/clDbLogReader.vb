' Reads change-log entries from the Config_LO_Log table on a background thread, newest first, for
' one row and any extra rows, and hands each batch to a derived class. The constructor records the
' highest log ID, and StartThread runs QueryLog, which walks backwards through ID windows, calls
' OnAddResults per batch and OnFinished at the end, then releases both data blocks. The window
' width adapts to how long each query takes. ParseLogRow separately turns a log row's old and new
' XML payloads into per-field old/new pairs.
Imports System.Threading
Imports System.Data.Common

Public MustInherit Class clDbLogReader : Implements IDisposable
    ''' <summary>
    ''' When not empty, QueryLog adds a LIKE filter on LO_DataNew for this text wrapped in %
    ''' wildcards; it must be set before the thread starts to take effect.
    ''' </summary>
    Public FilterFieldID As String

    Protected ReadOnly moIdentifier As clRowIdentifier
    Protected ReadOnly moAdditional As List(Of clRowIdentifier)
    ''' <summary>
    ''' Upper bound of the backward scan, fixed at construction; also the denominator of the
    ''' progress fraction.
    ''' </summary>
    Private mnMaxLogID As Long = 0

    Private Const mcnQueryMaxResults As Integer = 20
    ''' <summary>
    ''' Width of the LO_ID window per query, starting at 10,000 IDs; QueryLog widens it when queries
    ''' run fast.
    ''' </summary>
    Private mnQueryStep As Long = 1000 * 10
    Private Const mcnQueryMaxStep As Long = 1000 * 1000 * 10
    ''' <summary>
    ''' 300 ms and 10 ms expressed in ticks, so they compare directly with the Now.Ticks difference
    ''' measured around each query.
    ''' </summary>
    Private mnQueryTargetTime As Long = New TimeSpan(0, 0, 0, 0, 300).Ticks
    Private mnQueryMinTime As Long = New TimeSpan(0, 0, 0, 0, 10).Ticks
    Protected Const mcnMaxResults As Integer = 30
    Protected mnResultsCount As Integer = 0

    Protected DataBlock As clDataBlock = Nothing
    Protected DataBlockForRows As clDataBlock = Nothing

    Private moWorker As Thread
    Protected mbStop As Boolean = False

    Protected ReadOnly mstrFilterFieldID As String

    Public Sub New(oIdentifier As clRowIdentifier, oAdditional As List(Of clRowIdentifier), Optional strOnlyChangesForField As String = Nothing)
        moIdentifier = oIdentifier
        moAdditional = Coalesce(oAdditional, New List(Of clRowIdentifier))
        mstrFilterFieldID = strOnlyChangesForField

        ' Both blocks are disposed by ReleaseDataBlocks, either at the end of QueryLog or through
        ' Dispose; the Nothing checks there make a second release harmless.
        DataBlock = clDataEngine.GetNewDataBlock("frmLogViewer.QueryLog")
        DataBlockForRows = clDataEngine.GetNewDataBlock("frmLogViewer.QueryLog2")

        Dim oValue As Object = Nothing

        ' On SQL Server the table's current identity value is read first; any other backend, or a
        ' Nothing result, falls back to MAX(LO_ID).
        If DBLayer.SQLServer() Then
            oValue = DataBlock.GetDataEngine().GetValueFromQuery("SELECT IDENT_CURRENT('Config_LO_Log')", False, Nothing, True)
        End If

        If oValue Is Nothing Then
            oValue = DataBlock.GetDataEngine().GetValueFromQuery("SELECT MAX(LO_ID) FROM Config_LO_Log", False, Nothing, True)
        End If

        mnMaxLogID = MakeLong(oValue)
    End Sub

    Public Sub StartThread()
        ' Each call starts a new thread, so OnAddResults and OnFinished run on that thread, not on
        ' the caller's.
        Dim oThread As New Thread(AddressOf QueryLog)
        oThread.Start()
    End Sub

    Private Sub QueryLog()
        Dim strQuery As String = "SELECT TOP " & mcnQueryMaxResults.ToString() & " * FROM Config_LO_Log " & vbCrLf & "WHERE LO_ID BETWEEN @StartID AND @StopID AND ("
        Dim olPara As New List(Of DbParameter)

        Dim oStartPara As DbParameter = DBLayer.NewParameter("@StartID", mnMaxLogID)
        olPara.Add(oStartPara)
        Dim oStopPara As DbParameter = DBLayer.NewParameter("@StopID", mnMaxLogID)
        olPara.Add(oStopPara)

        ' Index 0 is moIdentifier and indexes 1 to Count map to moAdditional(I - 1). With one
        ' additional row the condition reads "(... @Tbl0 ...) OR (... @Tbl1 ...)", each group
        ' matching table, unique ID and owner.
        For I As Integer = 0 To moAdditional.Count()
            If I = 0 Then
                olPara.Add(DBLayer.NewParameter("@Tbl0", moIdentifier.Table.TableID))
                olPara.Add(DBLayer.NewParameter("@ID0", moIdentifier.Key))
                olPara.Add(DBLayer.NewParameter("@Owner0", moIdentifier.Owner))
            Else
                strQuery &= " OR " & vbCrLf
                olPara.Add(DBLayer.NewParameter("@Tbl" & I.ToString(), moAdditional(I - 1).Table.TableID))
                olPara.Add(DBLayer.NewParameter("@ID" & I.ToString(), moAdditional(I - 1).Key))
                olPara.Add(DBLayer.NewParameter("@Owner" & I.ToString(), moAdditional(I - 1).Owner))
            End If

            strQuery &= "(LO_TableID = @Tbl" & I.ToString() & " AND LO_UniqueID = @ID" & I.ToString() & " AND LO_Owner = @Owner" & I.ToString() & ")"
        Next

        strQuery &= ") " & vbCrLf

        If Not String.IsNullOrEmpty(FilterFieldID) Then
            strQuery &= "AND LO_DataNew like @FilterID" & vbCrLf
            olPara.Add(DBLayer.NewParameter("@FilterID", "%" & FilterFieldID & "%"))
        End If

        strQuery &= "ORDER BY LO_ID DESC"

        Dim oCmd As DbCommand = Nothing

        ' The start and stop parameter objects are built once; only their values change per pass,
        ' so the SQL text and parameter list stay the same throughout the loop.
        Dim lMax As Long = mnMaxLogID
        Do
            ' The window covers lMax - mnQueryStep + 1 through lMax inclusive, e.g. lMax 50,000
            ' and step 10,000 give 40,001 to 50,000, floored at 0.
            oStartPara.Value = Max(0, lMax - mnQueryStep + 1)
            oStopPara.Value = lMax

            ' mbStop is checked before and after the query, so a stop request skips both the next
            ' query and the delivery of a batch that was already fetched.
            If mbStop Then Exit Do

            Dim nStart As Long = Now.Ticks

            Dim oData As DataTable = DataBlock.ExecLayer.ExecuteDataTable(strQuery, olPara, oCmd, True, -1)
            Dim nTime As Long = Now.Ticks - nStart

            If mbStop Then Exit Do

            ' A full batch of 20 means the window may hold more rows; because rows are sorted by
            ' LO_ID descending, Rows(19) has the lowest ID, and the next window ends just below it
            ' (ID 49,500 gives lMax 49,499). A short batch means the window is exhausted, so the
            ' scan jumps down a whole step.
            If oData.Rows.Count = mcnQueryMaxResults Then
                lMax = MakeLong(oData.Rows(19).Item("LO_ID")) - 1
            Else
                lMax -= mnQueryStep
            End If

            lMax = Max(0, lMax)

            ' Progress is the share of the ID range already scanned: max 100,000 and lMax 60,000
            ' give 0.4.
            OnAddResults(oData, CDbl(mnMaxLogID - lMax) / CDbl(mnMaxLogID))

            ' The scan ends early once the protected mnResultsCount exceeds mcnMaxResults (30).
            If mnResultsCount > mcnMaxResults Then Exit Do

            ' Only queries faster than the target grow the step, by the integer ratio of target to
            ' actual time: 100 ms against 300 ms triples it from 10,000 to 30,000, then MinMax
            ' bounds it between 1000 and mcnQueryMaxStep.
            If Between(nTime, mnQueryMinTime, mnQueryTargetTime) Then
                mnQueryStep *= mnQueryTargetTime \ nTime
                mnQueryStep = MinMax(mnQueryStep, 1000, mcnQueryMaxStep)
            End If

            ' Pauses 200 ms between batches before the next window is queried.
            System.Threading.Thread.Sleep(200)
        Loop Until lMax <= 0

        OnFinished()
        ReleaseDataBlocks()
    End Sub

    Protected MustOverride Sub OnAddResults(ByVal oResults As DataTable, nPercent As Double)
    Protected MustOverride Sub OnFinished()

    Public Class clOldNew
        Private cstrLeer As String = "<leer>"

        Private mstrNewValue As String
        Private mstrOldValue As String
        Private moField As mdFieldmap.FieldMap.Entry

        Public Sub New(oField As mdFieldmap.FieldMap.Entry, strOld As String, strNew As String)
            moField = oField
            mstrOldValue = strOld
            mstrNewValue = strNew
        End Sub

        Public Sub SetNew(strNew As String)
            mstrNewValue = strNew
        End Sub

        Public ReadOnly Property FieldID As String
            Get
                Return moField.FieldID
            End Get
        End Property

        Public ReadOnly Property Feldname As String
            Get
                Return moField.FriendlyName & " (" & moField.FieldID & ")"
            End Get
        End Property

        Public ReadOnly Property AlterWert As String
            Get
                Return mstrOldValue
            End Get
        End Property

        Public ReadOnly Property NeuerWert As String
            Get
                Return mstrNewValue
            End Get
        End Property

        Public ReadOnly Property IsChanged As Boolean
            Get
                ' Old and new values are compared after Nothing is replaced by cstrLeer, so a
                ' field that is absent on both sides counts as unchanged.
                Return Coalesce(AlterWert, cstrLeer) <> Coalesce(NeuerWert, cstrLeer)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _T(Feldname, Nothing) & ": " & Coalesce(AlterWert, cstrLeer) & " -> " & Coalesce(NeuerWert, cstrLeer)
        End Function

    End Class

    Public Class clChangeSet : Inherits Dictionary(Of mdFieldmap.FieldMap.Entry, clOldNew)

        Public Row As clRowData

        ''' <summary>
        ''' Builds an identifier for the row the log entry refers to from log fields 9C002, 9C999
        ''' and 9C001; the owner field ID is 9C001's value plus "000", and Nothing is returned when
        ''' the row's field map lacks that ID.
        ''' </summary>
        Public ReadOnly Property GetChangedRowIdentifier As clRowIdentifier
            Get
                Dim strTableID As String = Me.Row.FieldData("9C002", Nothing).ValueStringNullable
                Dim lngUniqueID As String = Me.Row.FieldData("9C999", Nothing).ValueStringNullable
                Dim strOwnerFieldID As String = Me.Row.FieldData("9C001", Nothing).ValueStringNullable & "000"

                If Me.Row.Table.FieldMap.ContainsKey(strOwnerFieldID) Then
                    Return New clRowIdentifier(strTableID, lngUniqueID, Me.Row.Table.FieldMap(strOwnerFieldID).Table)
                Else
                    Return Nothing
                End If
            End Get
        End Property

    End Class

    Public Shared Function ParseLogRow(oRow As clRowData, strFilterFieldID As String) As clChangeSet
        Dim mnNew As New clChangeSet
        mnNew.Row = oRow

        ' 9C003 (old values) is processed before 9C004 (new values), so new values can be merged
        ' into entries created by the first pass through SetNew.
        For Each strField As String In {"9C003", "9C004"}
            Dim strData As String = oRow.FieldData(strField, Nothing).Text

            If Not String.IsNullOrEmpty(strData) Then
                Try
                    Dim oDoc As New Xml.XmlDocument()
                    Try
                        oDoc.LoadXml(strData)
                    Catch ex As Exception
                        ' A payload that fails to parse is retried once with every ampersand
                        ' escaped; if that also fails, the outer Catch skips this payload.
                        oDoc.LoadXml(strData.Replace("&", "&amp;"))
                    End Try

                    ' A version attribute of 2 or more selects the newer encoding, whose text is
                    ' assigned through XmlValue instead of being passed raw to the constructor.
                    Dim bNewFieldxmlFormat As Boolean = MakeInt(oDoc.DocumentElement.Attributes("version")?.Value) >= 2

                    For Each oEle As Xml.XmlElement In oDoc.FirstChild().ChildNodes
                        ' Element names carry one leading character before the field ID, which is
                        ' stripped here; IDs not in the global field map are ignored.
                        Dim strOriginalFieldid = oEle.Name.Substring(1)

                        If mdGlobals.FieldMap.ContainsKey(strOriginalFieldid) Then
                            If IsNotEmpty(strFilterFieldID) AndAlso strFilterFieldID <> strOriginalFieldid Then
                                Continue For
                            End If

                            Dim oField As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap(strOriginalFieldid)

                            ' Special fields are dropped except the table's key field.
                            If oField.IsSpecialField AndAlso (oField IsNot oField.Table.KeyField) Then
                                Continue For
                            End If

                            Dim oDestinationData As clRowData.clFieldData

                            If bNewFieldxmlFormat Then
                                oDestinationData = New clRowData.clFieldData(oField, Nothing)
                                oDestinationData.XmlValue = oEle.InnerText
                            Else
                                oDestinationData = New clRowData.clFieldData(oField, oEle.InnerText)
                            End If

                            If strField.Equals("9C003") Then
                                ' A duplicate field within the old-value XML makes Dictionary.Add
                                ' throw; the outer Catch then abandons the rest of that payload,
                                ' keeping the entries already added.
                                mnNew.Add(oField, New clOldNew(oField, oDestinationData.ValueStringNullable, Nothing))
                            Else
                                If mnNew.ContainsKey(oField) Then
                                    mnNew.Item(oField).SetNew(oDestinationData.ValueStringNullable)
                                Else
                                    mnNew.Add(oField, New clOldNew(oField, Nothing, oDestinationData.ValueStringNullable))
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If
        Next

        Return mnNew
    End Function

    ''' <summary>
    ''' Maps a change-event type to a short code for display; any type not listed yields an empty
    ''' string.
    ''' </summary>
    Public Function Aktion(mlAction As clDataChangeEventMgr.enChangeEventMessageType) As String
        Select Case mlAction
            Case clDataChangeEventMgr.enChangeEventMessageType.AddNew
                Return "NEU"
            Case clDataChangeEventMgr.enChangeEventMessageType.Update
                Return "AKT"
            Case clDataChangeEventMgr.enChangeEventMessageType.Delete
                Return "DEL"
            Case clDataChangeEventMgr.enChangeEventMessageType.ChangeID
                Return "KEY"
            Case clDataChangeEventMgr.enChangeEventMessageType.Report
                Return "REPORT"
            Case clDataChangeEventMgr.enChangeEventMessageType.MergeConflict
                Return "CONFL"
            Case clDataChangeEventMgr.enChangeEventMessageType.MergeConflictAutoResolve
                Return "AMRG"
            Case clDataChangeEventMgr.enChangeEventMessageType.Viewed
                Return "VIEWED"
            Case Else
                Return ""
        End Select
    End Function

    Private Sub ReleaseDataBlocks()
        If DataBlock IsNot Nothing Then
            DataBlock.Dispose()
            DataBlock = Nothing
        End If

        If DataBlockForRows IsNot Nothing Then
            DataBlockForRows.Dispose()
            DataBlockForRows = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes repeated Dispose calls skip ReleaseDataBlocks.
    ''' </summary>
    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ReleaseDataBlocks()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Platzieren Sie den Bereinigungscode in der Dispose(disposing As Boolean)-Methode.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

Public Class clRowLogReader : Inherits clDbLogReader

    ''' <summary>
    ''' Filled on the worker thread as batches arrive; Running turns False once OnFinished runs, so
    ''' a reader can poll it to know the list is complete.
    ''' </summary>
    Public Data As New List(Of clRowData)
    Public Running As Boolean = True

    Public Sub New(ri As clRowIdentifier)
        MyBase.New(ri, Nothing, Nothing)
        ' The scan starts as soon as the object is constructed, so FilterFieldID cannot be set
        ' before the first query.
        Me.StartThread()
    End Sub

    Protected Overrides Sub OnAddResults(oResults As DataTable, nPercent As Double)
        For Each oRow As DataRow In oResults.Rows
            ' Each log row becomes a clRowData for the 9C table, in the newest-first order of the
            ' query.
            Dim ld As New clRowData("9C", oRow)
            Data.Add(ld)
        Next
    End Sub

    Protected Overrides Sub OnFinished()
        Me.Running = False
    End Sub
End Class
