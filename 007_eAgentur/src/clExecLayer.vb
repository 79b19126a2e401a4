Imports System.Data.Common
Imports System.Threading
Imports Microsoft.Extensions.Logging

''' <summary>
''' Führt SQL über eine Verbindung der aktuellen Datenbankschicht (mdGlobals.DBLayer) aus. Jede
''' Anweisung läuft durch DBLayer.ReplaceSQL, die Varianten ...NoReplace übergehen das. Fehler
''' liefern Execute und ExecuteWithParameters als clError zurück (IsError/IsOk); mit bThrowErrors
''' und in den ...ThrowingErrors-Varianten werden sie geworfen. Transaktionen: BeginTrans beginnt
''' eine, TryBeginTrans nur wenn keine läuft, sonst nimmt es an der laufenden teil.
''' </summary>
Partial Public Class clExecLayer
    Implements IDisposable

    Public ReadOnly Creator As String
    Public ReadOnly ConnectionString As String

    ''' <summary> Timeout der Befehle in Sekunden (0 = unbegrenzt).
    ''' </summary>
    Public Property CommandTimeout As Integer

    Public ReadOnly Property Connection As DbConnection

    ''' <summary> Der zuletzt gestartete Befehl, den AbortCommand abbricht.
    ''' </summary>
    Public moCommand As DbCommand

    Private moTransaction As DbTransaction
    Private mbRollbackOnly As Boolean
    Private mdTransactionStart As Date
    Private moLastReader As DbDataReader
    Private mbHoly As Boolean
    Private ReadOnly moConnectionLock As New Object

    ''' <param name="nCommandTimeout">Timeout der Befehle in Sekunden</param>
    ''' <param name="bPooling">False: die Verbindung kommt nicht aus dem Pool und wird beim Schließen
    ''' wirklich getrennt, etwa um danach die Datenbank löschen zu können.</param>
    Public Sub New(ByVal strConnectionString As String, ByVal strCreator As String, ByVal nCommandTimeout As Integer, Optional ByVal bPooling As Boolean = True)
        If Not bPooling Then
            Dim oBuilder As New DbConnectionStringBuilder With {.ConnectionString = strConnectionString}
            oBuilder("Pooling") = False
            strConnectionString = oBuilder.ConnectionString
        End If
        ConnectionString = strConnectionString
        Creator = strCreator
        CommandTimeout = nCommandTimeout
        Connection = mdGlobals.DBLayer.NewConnection(strConnectionString)
        Connection.Open()
    End Sub

#Region "Ausführen"

    Private Function PrepareCommand(ByVal strSQL As String, ByVal arrParams As IEnumerable(Of DbParameter), ByVal nTimeout As Integer, ByVal bReplace As Boolean) As DbCommand
        If bReplace Then strSQL = mdGlobals.DBLayer.ReplaceSQL(strSQL, Me)
        ReconnectIfNeeded()
        Dim oCommand = Connection.CreateCommand()
        oCommand.CommandText = strSQL
        oCommand.CommandTimeout = If(nTimeout >= 0, nTimeout, CommandTimeout)
        oCommand.Transaction = moTransaction
        If arrParams IsNot Nothing Then
            For Each oParam In arrParams
                If oParam IsNot Nothing Then oCommand.Parameters.Add(oParam)
            Next
        End If
        moCommand = oCommand
        Return oCommand
    End Function

    ''' <summary> Gibt die Parameter wieder frei, damit der Aufrufer sie erneut verwenden kann.
    ''' </summary>
    Private Sub ReleaseCommand(ByVal oCommand As DbCommand)
        If oCommand Is Nothing Then Return
        oCommand.Parameters.Clear()
        oCommand.Dispose()
    End Sub

    Private Function MakeError(ByVal ex As Exception, ByVal strSQL As String) As clError
        Dim oError As New clError With {.Description = ex.Message, .Source = strSQL, .Severity = LogLevel.Error, .Number = -1}
        Dim oDbEx = TryCast(ex, DbException)
        If oDbEx IsNot Nothing AndAlso oDbEx.ErrorCode <> 0 Then oError.Number = oDbEx.ErrorCode
        Return oError
    End Function

    Private Function HandleError(ByVal ex As Exception, ByVal strSQL As String, ByVal bThrowErrors As Boolean) As clError
        CheckAndLogTimeoutException(ex, strSQL)
        LogException("clExecLayer " & Creator, strSQL, ex)
        If bThrowErrors Then Throw ex
        Return MakeError(ex, strSQL)
    End Function

    ''' <summary>
    ''' Führt eine Anweisung ohne Ergebnismenge aus; nRowsAffected erhält die Zahl der geänderten
    ''' Zeilen.
    ''' </summary>
    Public Function Execute(ByVal strSQL As String, Optional ByVal bThrowErrors As Boolean = False, Optional ByVal nTimeout As Integer = -1,
                            Optional ByVal bReplace As Boolean = True, Optional ByRef nRowsAffected As Integer = 0, Optional ByVal bTrace As Boolean = True) As clError
        Return ExecuteCore(strSQL, Nothing, bThrowErrors, nTimeout, bReplace, nRowsAffected, bTrace)
    End Function

    Public Function ExecuteWithParameters(ByVal strSQL As String, ByVal arrParams As IEnumerable(Of DbParameter), Optional ByVal bThrowErrors As Boolean = False,
                                          Optional ByRef nRowsAffected As Integer = 0, Optional ByVal nTimeout As Integer = -1) As clError
        Return ExecuteCore(strSQL, arrParams, bThrowErrors, nTimeout, True, nRowsAffected, True)
    End Function

    Public Function ExecuteWithParametersNoTrace(ByVal strSQL As String, ByVal arrParams As IEnumerable(Of DbParameter), Optional ByVal bThrowErrors As Boolean = False,
                                                 Optional ByRef nRowsAffected As Integer = 0, Optional ByVal nTimeout As Integer = -1) As clError
        Return ExecuteCore(strSQL, arrParams, bThrowErrors, nTimeout, True, nRowsAffected, False)
    End Function

    Private Function ExecuteCore(ByVal strSQL As String, ByVal arrParams As IEnumerable(Of DbParameter), ByVal bThrowErrors As Boolean, ByVal nTimeout As Integer,
                                 ByVal bReplace As Boolean, ByRef nRowsAffected As Integer, ByVal bTrace As Boolean) As clError
        Dim oCommand As DbCommand = Nothing
        SyncLock moConnectionLock
            Try
                oCommand = PrepareCommand(strSQL, arrParams, nTimeout, bReplace)
                Using If(bTrace, Trace("clExecLayer.Execute", oCommand.CommandText), Nothing)
                    nRowsAffected = oCommand.ExecuteNonQuery()
                End Using
                Return New clError
            Catch ex As Exception
                Return HandleError(ex, strSQL, bThrowErrors)
            Finally
                ReleaseCommand(oCommand)
            End Try
        End SyncLock
    End Function

    ''' <summary> Erster Wert der ersten Zeile, Nothing für keine Zeile oder DBNull.
    ''' </summary>
    Public Function ExecuteScalar(ByVal strSQL As String, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing, Optional ByVal nTimeout As Integer = -1,
                                  Optional ByVal bThrowErrors As Boolean = False) As Object
        Return ExecuteScalarCore(strSQL, arrParams, nTimeout, bThrowErrors, True, True)
    End Function

    Public Function ExecuteScalarThrowingErrors(ByVal strSQL As String, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing, Optional ByVal nTimeout As Integer = -1) As Object
        Return ExecuteScalarCore(strSQL, arrParams, nTimeout, True, True, True)
    End Function

    Public Function ExecuteScalarThrowingErrorsNoReplace(ByVal strSQL As String, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing, Optional ByVal nTimeout As Integer = -1) As Object
        Return ExecuteScalarCore(strSQL, arrParams, nTimeout, True, False, True)
    End Function

    Public Function ExecuteScalarThrowingErrorsNoReplaceNoTrace(ByVal strSQL As String, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing, Optional ByVal nTimeout As Integer = -1) As Object
        Return ExecuteScalarCore(strSQL, arrParams, nTimeout, True, False, False)
    End Function

    Private Function ExecuteScalarCore(ByVal strSQL As String, ByVal arrParams As IEnumerable(Of DbParameter), ByVal nTimeout As Integer, ByVal bThrowErrors As Boolean,
                                       ByVal bReplace As Boolean, ByVal bTrace As Boolean) As Object
        Dim oCommand As DbCommand = Nothing
        SyncLock moConnectionLock
            Try
                oCommand = PrepareCommand(strSQL, arrParams, nTimeout, bReplace)
                Using If(bTrace, Trace("clExecLayer.ExecuteScalar", oCommand.CommandText), Nothing)
                    Dim oResult = oCommand.ExecuteScalar()
                    Return If(IsDBNull(oResult), Nothing, oResult)
                End Using
            Catch ex As Exception
                HandleError(ex, strSQL, bThrowErrors)
                Return Nothing
            Finally
                ReleaseCommand(oCommand)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Öffnet einen DataReader; Nothing bei einem Fehler, wenn bThrowErrors False ist. Mit
    ''' oChangeHandler meldet SQL Server spätere Änderungen am Ergebnis.
    ''' </summary>
    Public Function ExecuteDataReader(ByVal strSQL As String, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing,
                                      Optional ByVal oChangeHandler As Microsoft.Data.SqlClient.OnChangeEventHandler = Nothing,
                                      Optional ByVal bThrowErrors As Boolean = True, Optional ByVal bTrace As Boolean = True,
                                      Optional ByVal nTimeout As Integer = -1, Optional ByVal eBehavior As CommandBehavior = CommandBehavior.Default) As DbDataReader
        Dim oCommand As DbCommand = Nothing
        SyncLock moConnectionLock
            Try
                oCommand = PrepareCommand(strSQL, arrParams, nTimeout, True)
                If oChangeHandler IsNot Nothing AndAlso TypeOf oCommand Is Microsoft.Data.SqlClient.SqlCommand Then
                    Dim oDependency As New Microsoft.Data.SqlClient.SqlDependency(DirectCast(oCommand, Microsoft.Data.SqlClient.SqlCommand))
                    AddHandler oDependency.OnChange, oChangeHandler
                End If
                Using If(bTrace, Trace("clExecLayer.ExecuteDataReader", oCommand.CommandText), Nothing)
                    moLastReader = oCommand.ExecuteReader(eBehavior)
                End Using
                oCommand.Parameters.Clear()
                Return moLastReader
            Catch ex As Exception
                ReleaseCommand(oCommand)
                HandleError(ex, strSQL, bThrowErrors)
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary> Liest das ganze Ergebnis in eine DataTable.
    ''' </summary>
    Public Function ExecuteDataTable(ByVal strSQL As String, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing, Optional ByRef oCommand As DbCommand = Nothing,
                                     Optional ByVal bThrowErrors As Boolean = True, Optional ByVal nTimeout As Integer = -1, Optional ByVal bTrace As Boolean = True) As DataTable
        Using oReader = ExecuteDataReader(strSQL, arrParams, Nothing, bThrowErrors, bTrace, nTimeout)
            If oReader Is Nothing Then Return Nothing
            oCommand = moCommand
            Dim dt As New DataTable
            dt.Load(oReader)
            Return dt
        End Using
    End Function

    ''' <summary> Bricht den laufenden Befehl ab.
    ''' </summary>
    Public Sub AbortCommand()
        Try
            moCommand?.Cancel()
        Catch ex As Exception
            TraceWarn("clExecLayer.AbortCommand: " & ex.Message)
        End Try
    End Sub

    ''' <summary> Wartet, bis der zuletzt geöffnete DataReader geschlossen ist (höchstens CommandTimeout).
    ''' </summary>
    Public Sub WaitForIdle()
        Dim dEnd = Now.AddSeconds(Math.Max(CommandTimeout, 30))
        While moLastReader IsNot Nothing AndAlso Not moLastReader.IsClosed AndAlso Now < dEnd
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary> Öffnet die Verbindung wieder, wenn sie geschlossen oder abgebrochen ist.
    ''' </summary>
    Public Sub ReconnectIfNeeded()
        If Connection.State = ConnectionState.Open Then Return
        If moTransaction IsNot Nothing Then Throw New mimevel.common.Exceptions.MimevelException("clExecLayer: Die Verbindung wurde während einer Transaktion getrennt.")
        If Connection.State <> ConnectionState.Closed Then Connection.Close()
        Connection.Open()
    End Sub

    ''' <summary> Sperrt die Verbindung für den Aufrufer, bis der Rückgabewert freigegeben wird.
    ''' </summary>
    Public Function BeginUseConnection() As clDBConnManager
        Return New clDBConnManager(Me, moConnectionLock)
    End Function

    ''' <summary> Protokolliert eine Zeitüberschreitung mit der Anweisung; True, wenn ex eine war.
    ''' </summary>
    Public Function CheckAndLogTimeoutException(ByVal ex As Exception, ByVal strSQL As String) As Boolean
        If Not mdGlobals.DBLayer.IsTimeOutException(ex) Then Return False
        LogWarning("clExecLayer " & Creator, _TF("Zeitüberschreitung nach {0} Sekunden", CommandTimeout), strSQL)
        Return True
    End Function

    Public Function GetSQLVersion() As String
        Return Connection.ServerVersion
    End Function

    Public Function IsAzureSqlServer() As Boolean
        Return mdGlobals.DBLayer.IsAzureSqlServer(Me)
    End Function

    Public Function GetDBFunctions() As clDBFunctions
        Return New clDBFunctions(Me)
    End Function

    ''' <summary>
    ''' Die Verbindung bleibt für den ganzen Programmlauf bestehen (etwa die der Zähler): Dispose
    ''' schließt sie nicht.
    ''' </summary>
    Public Sub MarkHoly()
        mbHoly = True
    End Sub

#End Region

#Region "Transaktionen"

    Public Function TransactionRunning() As Boolean
        Return moTransaction IsNot Nothing
    End Function

    ''' <summary> Die laufende Transaktion der Verbindung, etwa für SqlBulkCopy; Nothing ohne eine.
    ''' </summary>
    Public ReadOnly Property CurrentTransaction As DbTransaction
        Get
            Return moTransaction
        End Get
    End Property

    ''' <summary> Beginnt eine Transaktion; läuft schon eine, wird eine Ausnahme geworfen.
    ''' </summary>
    Public Function BeginTrans(Optional ByVal eIsolationLevel As IsolationLevel = IsolationLevel.Unspecified) As clSqlTransaction
        SyncLock moConnectionLock
            If moTransaction IsNot Nothing Then Throw New mimevel.common.Exceptions.MimevelException("clExecLayer.BeginTrans: Es läuft bereits eine Transaktion. " & GetCurrentTransactionInfo())
            ReconnectIfNeeded()
            moTransaction = Connection.BeginTransaction(eIsolationLevel)
            mbRollbackOnly = False
            mdTransactionStart = Now
            Return New clSqlTransaction(Me, True)
        End SyncLock
    End Function

    ''' <summary>
    ''' Beginnt eine Transaktion, wenn keine läuft. Sonst nimmt das Ergebnis an der laufenden teil:
    ''' sein Commit tut nichts, sein Rollback lässt die laufende am Ende zurückrollen.
    ''' </summary>
    Public Function TryBeginTrans() As clSqlTransaction
        SyncLock moConnectionLock
            If moTransaction IsNot Nothing Then Return New clSqlTransaction(Me, False)
            Return BeginTrans()
        End SyncLock
    End Function

    Public Sub CommitTrans()
        CommitTrans(New clSqlTransaction(Me, True))
    End Sub

    ''' <summary>
    ''' Bestätigt die Transaktion, wenn oTrans sie begonnen hat. Wurde ein Teil zurückgerollt, wird
    ''' sie stattdessen zurückgerollt und eine Ausnahme geworfen.
    ''' </summary>
    Public Sub CommitTrans(ByVal oTrans As clSqlTransaction)
        If oTrans Is Nothing Then Return
        oTrans.Committed = True
        If Not oTrans.IsOwner Then Return
        SyncLock moConnectionLock
            If moTransaction Is Nothing Then Return
            If mbRollbackOnly Then
                RollbackCore()
                Throw New mimevel.common.Exceptions.MimevelException("clExecLayer.CommitTrans: Ein Teil der Transaktion wurde zurückgerollt, die Transaktion wurde daher zurückgerollt.")
            End If
            Try
                moTransaction.Commit()
            Finally
                EndTransaction()
            End Try
        End SyncLock
    End Sub

    Public Sub RollbackTrans()
        RollbackTrans(New clSqlTransaction(Me, True))
    End Sub

    ''' <summary>
    ''' Rollt die Transaktion zurück, wenn oTrans sie begonnen hat; ein Teilnehmer markiert sie nur
    ''' zum Zurückrollen. Nothing (Fehler vor dem Beginn) und ein schon bestätigter Teil tun nichts.
    ''' </summary>
    Public Sub RollbackTrans(ByVal oTrans As clSqlTransaction)
        If oTrans Is Nothing OrElse oTrans.Committed Then Return
        SyncLock moConnectionLock
            If moTransaction Is Nothing Then Return
            If oTrans.IsOwner Then
                RollbackCore()
            Else
                mbRollbackOnly = True
            End If
        End SyncLock
    End Sub

    Public Sub RollbackTransIfTransRunning()
        If TransactionRunning() Then RollbackTrans()
    End Sub

    Private Sub RollbackCore()
        Try
            moTransaction.Rollback()
        Catch ex As Exception
            LogException("clExecLayer.RollbackTrans", ex)
        Finally
            EndTransaction()
        End Try
    End Sub

    Private Sub EndTransaction()
        moTransaction.Dispose()
        moTransaction = Nothing
        mbRollbackOnly = False
    End Sub

    ''' <summary> Beschreibung der laufenden Transaktion für Fehlermeldungen.
    ''' </summary>
    Public Function GetCurrentTransactionInfo() As String
        If moTransaction Is Nothing Then Return ""
        Return $"Transaktion von {Creator} seit {mdTransactionStart:HH:mm:ss} ({moTransaction.IsolationLevel})"
    End Function

#End Region

#Region "XML-Export"
    ''' <summary>
    ''' Führt eine Export-Abfrage im Stil von FOR XML EXPLICIT aus (Spalten Tag, Parent und [row!1!Name]) und
    ''' schreibt jede Zeile als Element row mit einem Attribut je Spalte; lstFields nennt die Felder der
    ''' Spalten in ihrer Reihenfolge und bestimmt das Format der Werte. Leere Werte entfallen.
    ''' </summary>
    Public Function ExportXml(ByVal strTableID As String, ByVal lstFields As List(Of mdFieldmap.FieldMap.Entry), ByVal strSQL As String, ByVal nTimeout As Integer) As String
        Return ExportXmlCore(lstFields, strSQL, nTimeout, False)
    End Function

    ''' <summary>
    ''' Wie ExportXml, im Format, das der XML-Transferserver ausliefert und clSyncSystem einliest: die Texte
    ''' sind nicht kodiert (info StringEncoding="None"), leere Werte stehen als [[NULL]], und am Ende nennt
    ''' result rows die Zahl der Zeilen. arrParams sind die Parameter der Abfrage.
    ''' </summary>
    Public Function ExportXmltransferServerXml(ByVal strTableID As String, ByVal lstFields As List(Of mdFieldmap.FieldMap.Entry), ByVal strSQL As String, ByVal nTimeout As Integer, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing) As String
        Return ExportXmlCore(lstFields, strSQL, nTimeout, True, arrParams)
    End Function

    Private Function ExportXmlCore(ByVal lstFields As List(Of mdFieldmap.FieldMap.Entry), ByVal strSQL As String, ByVal nTimeout As Integer, ByVal bTransferServer As Boolean, Optional ByVal arrParams As IEnumerable(Of DbParameter) = Nothing) As String
        Dim oText As New IO.StringWriter(Globalization.CultureInfo.InvariantCulture)
        Dim nRows As Integer = 0
        Using oWriter = Xml.XmlWriter.Create(oText, New Xml.XmlWriterSettings With {.OmitXmlDeclaration = True})
            oWriter.WriteStartElement("root")
            If bTransferServer Then
                oWriter.WriteStartElement("info")
                oWriter.WriteAttributeString("StringEncoding", "None")
                oWriter.WriteEndElement()
            End If
            Using oReader = ExecuteDataReader(strSQL, arrParams, Nothing, True, True, nTimeout)
                Do While oReader.Read()
                    nRows += 1
                    oWriter.WriteStartElement("row")
                    Dim nField As Integer = 0
                    For i As Integer = 0 To oReader.FieldCount - 1
                        Dim strName As String = oReader.GetName(i)
                        If Not strName.StartsWith("row!", StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim oField As mdFieldmap.FieldMap.Entry = If(lstFields IsNot Nothing AndAlso nField < lstFields.Count, lstFields(nField), Nothing)
                        nField += 1
                        strName = strName.Substring(strName.LastIndexOf("!"c) + 1)
                        If oReader.IsDBNull(i) Then
                            If bTransferServer Then oWriter.WriteAttributeString(strName, "[[NULL]]")
                        Else
                            oWriter.WriteAttributeString(strName, FormatXmlValue(oReader.GetValue(i), oField))
                        End If
                    Next
                    oWriter.WriteEndElement()
                Loop
            End Using
            If bTransferServer Then
                oWriter.WriteStartElement("result")
                oWriter.WriteAttributeString("rows", nRows.ToString(Globalization.CultureInfo.InvariantCulture))
                oWriter.WriteEndElement()
            End If
            oWriter.WriteEndElement()
        End Using
        Return oText.ToString()
    End Function

    ''' <summary> Werte wie FOR XML: Datum ISO 8601, Zahlen invariant, Wahrheitswerte 1/0, Bytes Base64.
    ''' </summary>
    Private Shared Function FormatXmlValue(ByVal oValue As Object, ByVal oField As mdFieldmap.FieldMap.Entry) As String
        If TypeOf oValue Is Date Then Return CDate(oValue).ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        If TypeOf oValue Is Boolean Then Return If(CBool(oValue), "1", "0")
        If TypeOf oValue Is Byte() Then Return Convert.ToBase64String(CType(oValue, Byte()))
        If oField IsNot Nothing AndAlso oField.FieldType = mdFieldmap.enFieldType.enBool AndAlso IsNumeric(oValue) Then Return If(CDbl(oValue) <> 0, "1", "0")
        Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
    End Function
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If mbHoly Then Return
        RollbackTransIfTransRunning()
        Connection.Dispose()
    End Sub

End Class
