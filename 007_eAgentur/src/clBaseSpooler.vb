' Reads spooler queue entries from the SP table (columns C5xxx) and turns them into clSpool
' objects, and brackets a session of adding jobs. GetSpoolerEntriesEx is the central query
' builder: it filters by provider type and current owner, applies a caller-supplied where
' callback, and loads each resulting ID through GetSpoolerEntryById. RunProcessSpooledDocuments
' takes a session lock, fetches matching entries and hands them to a processing callback. BeginAdd
' and Commit must be called as a pair: BeginAdd sets the run and job IDs, Commit clears the flag
' and run ID and then calls InternalCommit, and both forward to the export-as-PDF instance when it
' is active.
Imports eAgentur.xtbl

Public Class clBaseSpooler
  ''' <summary>
  ''' Created in the constructor; the instance overload of GetSpoolerEntriesByBatchId takes its
  ''' owner filter from this field's data engine, not from the data block passed in.
  ''' </summary>
  Protected dataBlock As clDataBlock
  ''' <summary>
  ''' Set by BeginAdd and reset by Commit, so it is True only between the two calls.
  ''' </summary>
  Protected BeginAddCalled As Boolean = False


  Protected mstrMassActionRunID As String = Nothing
  ''' <summary>
  ''' Derived in BeginAdd, where Coalesce falls back to a fresh GUID when no run ID is given; Commit
  ''' leaves it unchanged.
  ''' </summary>
  Protected mstrJobGUID As String = Nothing


  ''' <summary>
  ''' A status string is a one-digit group prefix followed by two digits and a text, e.g. "1" &amp;
  ''' "00 - Lokale Warteschlange" gives "100 - Lokale Warteschlange", so the first character alone
  ''' identifies the group.
  ''' </summary>
  Public Const c_strJobStatusPrefix1xxWarteschlange As String = "1"
  Public Const c_strJobStatusPrefix2xxVerarbeitung As String = "2"
  Public Const c_strJobStatusPrefix5xxFehler As String = "5"
  Public Const c_strJobStatusPrefix6xxGeloescht As String = "6"
  Public Const c_strJobStatusPrefix9xxAbgeschlossen As String = "9"

  Public Const c_strJobStatusAddedToSpooler As String = c_strJobStatusPrefix1xxWarteschlange & "00 - Lokale Warteschlange"
  Public Const c_strJobStatusRemoteWaitForCommit As String = c_strJobStatusPrefix1xxWarteschlange & "15 - Warte auf Freigabe"
  Public Const c_strJobStatusRemoteOK As String = c_strJobStatusPrefix2xxVerarbeitung & "00 - OK"
  Public Const c_strJobStatusErrorCode As String = c_strJobStatusPrefix5xxFehler & "00 - Fehler: "
  Public Const c_strJobStatusRemoteDeleted As String = c_strJobStatusPrefix6xxGeloescht & "00 - Gelöscht"
  Public Const c_strJobStatusLocallyDeleted As String = c_strJobStatusPrefix6xxGeloescht & "01 - Lokal gelöscht"
  Public Const c_strJobStatusDeclinedAcceptance As String = c_strJobStatusPrefix6xxGeloescht & "10 - Freigabe abgelehnt"
  Public Const c_strJobStatusHidden As String = c_strJobStatusPrefix6xxGeloescht & "11 - Lokal entfernt, Remote evtl. vorhanden "
  Public Const c_strJobStatusCompleted As String = c_strJobStatusPrefix9xxAbgeschlossen & "00 - Abgeschlossen"

  ''' <summary>
  ''' Uses the 9xx prefix, so a cancelled process ("920 - Storniert") falls into the completed
  ''' group.
  ''' </summary>
  Public Const c_strProcessStatusCanceled As String = c_strJobStatusPrefix9xxAbgeschlossen & "20 - Storniert"

  ' Spaltennamen der Übersichtstabellen der Spooler-Dialoge
  Public Const c_strColumnCreationDate As String = "Auftragsdatum"
  Public Const c_strColumnStatus As String = "Status"
  Public Const c_strColumnSpoolID As String = "SP_ID"
  Public Const c_strColumnSpoolObject As String = "SP_OBJ"

  Public Sub New()
    dataBlock = clDataEngine.GetNewDataBlock("clBaseSpooler:new")
  End Sub


  ''' <summary>
  ''' Builds a row identifier from the ID, the current C5 owner and the SP table, then creates T
  ''' through reflection with the arguments (data block, row); a T without a matching constructor
  ''' fails at runtime.
  ''' </summary>
  Public Overloads Shared Function GetSpoolerEntryById(Of T As clSpool)(oDataBlock As clDataBlock, id As String) As T
    Return Activator.CreateInstance(GetType(T), oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(id, oDataBlock.GetDataEngine().GetCurrentOwner("C5"), xtbl.SP.Table), True))
  End Function

  ''' <summary>
  ''' Selects only C5000 for one provider type and narrows it to the current owner (C5999) and the
  ''' given batch (C5802).
  ''' </summary>
  Public Overloads Function GetSpoolerEntriesByBatchId(Of T As clSpool)(oDatablock As clDataBlock, providerTyp As String, batchId As String) As List(Of T)
    Return GetSpoolerEntriesEx(Of T)(oDatablock, New String() {"C5000"}, providerTyp, Sub(oSql As clSQLQuery)
                                                                                         oSql.AddSimpleWhereClause("C5999", dataBlock.GetDataEngine().GetCurrentOwner("C5"), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                         oSql.AddSimpleWhereClause("C5802", batchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                       End Sub, False)
  End Function

  ''' <summary>
  ''' Same batch filter, but the provider type is fixed to the class name of clEBriefSpooler.
  ''' </summary>
  Public Overloads Shared Function GetSpoolerEntriesByBatchId(Of T As clSpool)(dataBlock As clDataBlock, batchId As String) As List(Of T)
    Return GetSpoolerEntriesEx(Of T)(dataBlock, New String() {"C5000"}, New String() {GetType(clEBriefSpooler).Name}, Sub(oSql As clSQLQuery)
                                                                                                                          oSql.AddSimpleWhereClause("C5999", dataBlock.GetDataEngine().GetCurrentOwner("C5"), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                          oSql.AddSimpleWhereClause("C5802", batchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                        End Sub, False)
  End Function


  ' Achtung: Verwendung nur im Kontext eines Spoolers! Die Job-Daten befinden sich im bei diesem Aufruf aktiven DataSet
  Friend Shared Function GetSpoolerBatchEntryByBatchId(ByVal oDataBlock As clDataBlock, ByVal strBatchID As String, Optional ByVal providerTyp As String = Nothing) As clSpool
    ' Selects all SP fields, optionally restricted to one provider type, and matches the batch in
    ' C5802; it returns a plain clSpool, not a subclass.
    Dim oSql As New clSQLQuery(oDataBlock)

    oSql.AddFields(xtbl.SP.Table.Fields)

    ' Nur einen Batch pro Provider-Typ behandeln
    If providerTyp IsNot Nothing Then
      oSql.AddSimpleWhereClause("C5800", providerTyp, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
    End If

    oSql.AddSimpleWhereClause("C5802", strBatchID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

    ' No order clause is set, so when several rows share the batch ID, the database's row order
    ' decides which one is returned; no match yields Nothing.
    Dim dataEntry As clRowData = clDataEngine.GetRowDataList(oDataBlock, oSql.SQL, Nothing).FirstOrDefault()
    If dataEntry Is Nothing Then Return Nothing

    Return New clSpool(oDataBlock, dataEntry)
  End Function

  Protected Shared Function GetSpoolerEntriesEx(Of T As clSpool)(dataBlock As clDataBlock, fields() As String, providerTyp As String, where As Action(Of clSQLQuery), Optional groupByProcessID As Boolean = False) As List(Of T)
    ' Wraps the single provider type in a one-element array, so the equals branch of the main
    ' overload is used.
    Return GetSpoolerEntriesEx(Of T)(dataBlock, fields, New String() {providerTyp}, where, groupByProcessID)
  End Function

  Protected Friend Shared Function GetSpoolerEntriesEx(Of T As clSpool)(dataBlock As clDataBlock, fields() As String, providerTypes() As String, where As Action(Of clSQLQuery), Optional groupByProcessID As Boolean = False) As List(Of T)
    Dim oSql As New clSQLQuery(dataBlock)
    If Not groupByProcessID Then
      oSql.AddFields(fields)
      ' Several provider types become an IN clause, exactly one becomes an equals clause; an empty
      ' array fails on providerTypes(0).
      If providerTypes.Length > 1 Then
        oSql.AddSimpleWhereClause("C5800", providerTypes, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
      Else
        oSql.AddSimpleWhereClause("C5800", providerTypes(0), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
      End If

    Else
      ' Grouped mode returns one row per batch (C5802), taking the first C5000 and C5801 of each
      ' group; it supports exactly one provider type, as the assertion below requires.
      oSql.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
      oSql.AddField("C5000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMFirst, clSQLQuery.enExpressionType.NormalField, "")
      oSql.AddField("C5802", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
      oSql.AddField("C5801", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMFirst, clSQLQuery.enExpressionType.NormalField, "")

      System.Diagnostics.Trace.Assert(providerTypes.Length = 1)
      oSql.AddSimpleWhereClause("C5800", providerTypes(0), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
    End If

    ' Both modes are limited to rows of the current C5 owner.
    oSql.AddSimpleWhereClause("C5999", dataBlock.GetDataEngine().GetCurrentOwner("C5"), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

    ' The caller's conditions are appended after the built-in provider and owner conditions.
    where(oSql) ' create as less results as possible

    Dim sql As String
    If Not groupByProcessID Then
      ' In grouped mode no order clause is added; instead "ORDER BY 3" sorts on the third selected
      ' field, C5801, descending.
      oSql.AddOrderClause("C5801", True, "") ' always sort by process_date from here on
      sql = oSql.SQL
    Else
      sql = oSql.SQL
      sql &= " ORDER BY 3 DESC"

    End If
    ' The result is read as a two-dimensional array whose column 0 holds C5000, which is the first
    ' field in both modes.
    Dim oReader = dataBlock.GetDataEngine.GetListFromQuery(sql, False, False, Nothing, True, -1)

    Dim list As New List(Of T)

    Try
      If Not oReader Is Nothing Then

        For i As Integer = 0 To oReader.GetUpperBound(0)

          ' Each ID triggers its own row query, so N results cost N further queries; in grouped
          ' mode this loads one entry per batch.
          Dim entry As T = GetSpoolerEntryById(Of T)(dataBlock, oReader(i, 0).ToString)

          list.Add(entry)

        Next

      End If
    Catch ex As Exception
      ' On any error the message is shown and the entries loaded so far are still returned, so the
      ' list can be partial.
      Call ShowError(ex, _T("Fehler in GetSpoolerEntries", Nothing), True)
    End Try


    Return list


  End Function

  ''' <summary>
  ''' Uses its own data block, disposed at the end, which hides the dataBlock field inside this
  ''' method.
  ''' </summary>
  Protected Function RunProcessSpooledDocuments(Of T As clSpool)(progressReportTarget As clEBriefBase.IProgressReport, spoolerType As String, where As Action(Of clSQLQuery), processFiles As Func(Of List(Of T), Boolean)) As Boolean

    Using dataBlock As clDataBlock = clDataEngine.GetNewDataBlock("clBaseSpooler:GetSpoolerEntries")

      Using lockAction = SessionInfo.CreateLockAction(dataBlock.GetDataEngine, clSessionInfo.enLockAction.enEBriefSpooler, xtbl.SP.Table.DefaultOwner(), "EBrief-Spooler")
        ' If the lock cannot be obtained, the user is warned, progress is finished and False is
        ' returned before any query runs.
        If lockAction.LockAction(8) = False Then
          lockAction.ShowWarnMessage(Nothing)
          progressReportTarget.Finished()
          Return False
        End If

        Try
          ' Adds the owner condition and then the caller's where conditions to the provider-type
          ' query.
          Dim spoolerEntries As List(Of T) = GetSpoolerEntriesEx(Of T)(dataBlock, New String() {"C5000"}, New String() {spoolerType}, Sub(oSql As clSQLQuery)
                                                                                                                                      oSql.AddSimpleWhereClause("C5999", dataBlock.GetDataEngine().GetCurrentOwner("C5"), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                      where(oSql)
                                                                                                                                    End Sub, False)
          ' Enthält die Liste Einträge ?
          If spoolerEntries.Count = 0 Then Return True

          ' Vorgang aufrufen
          Return processFiles(spoolerEntries)

        Finally
          ' Werte wieder löschen und Locking stoppen
          lockAction.ReleaseAction()

          ' This Finally runs on every return inside the Try, including the early True for an
          ' empty list, so the lock is always released and progress finished; a missing progress
          ' target is skipped.
          If Not progressReportTarget Is Nothing Then
            progressReportTarget.Finished()
          End If

        End Try
      End Using
    End Using

  End Function

  ''' <summary>
  ''' Starts an add session; with no run ID a new GUID becomes the job ID, otherwise the run ID is
  ''' reused as the job ID.
  ''' </summary>
  Public Sub BeginAdd(strMassActionRunID As String)
    mstrMassActionRunID = strMassActionRunID
    mstrJobGUID = Coalesce(mstrMassActionRunID, Guid.NewGuid.ToString())
    BeginAddCalled = True

    ' Sonderinstruktionen für eEBrief
    If TypeOf (clEBriefBase.Instance) Is clEBriefExportAsPDFs Then
      ' Only when the global instance is the PDF export variant is it given the job GUID.
      TryCast(clEBriefBase.Instance, clEBriefExportAsPDFs).InternalBeginAdd(mstrJobGUID)
    End If

  End Sub

  ''' <summary>
  ''' The flag and run ID are cleared before InternalCommit, so the session is reset even if it
  ''' throws; any exception is swallowed, and the caller sees no failure.
  ''' </summary>
  Public Sub Commit()
    Try
      BeginAddCalled = False
      mstrMassActionRunID = Nothing

      InternalCommit()
    Catch ex As Exception
      Call SilentlyIgnoreException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Overrides that do not call the base method skip the forwarding to the PDF export instance.
  ''' </summary>
  Protected Overridable Sub InternalCommit()

    ' Sonderinstruktionen für eEBrief
    If TypeOf (clEBriefBase.Instance) Is clEBriefExportAsPDFs Then
      TryCast(clEBriefBase.Instance, clEBriefExportAsPDFs).InternalCommit()
    End If
  End Sub
End Class
