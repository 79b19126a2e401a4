' Implements the SQL Server database layer: it builds SqlClient connections, commands, adapters
' and parameters, and bulk-loads a DataTable into a new table. PrepareAuthToken can get an Entra
' ID access token in the background and store it in a field, and NewConnection then attaches it to
' each new connection, so PrepareAuthToken must finish before connections are created for the
' token to be used. Every connection reaching the Open state gets SetArithAbort.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports System.Threading

Public Class clDBLayerSQLServer
    Inherits clDBLayerSQLServerBase

    ''' <summary>
    ''' Stays Nothing until PrepareAuthToken's background task finishes; while Nothing,
    ''' NewConnection uses the connection string unchanged.
    ''' </summary>
    Private mstrSqlServerAccessToken As String = Nothing

    Public Sub New()
        Settings.DBType = clDataEngine.enDBType.SQL_SQLSERVER
    End Sub

    Public Overrides Function NewConnection(strConnection As String) As DbConnection
        Dim ret As SqlConnection

        If (mstrSqlServerAccessToken IsNot Nothing) Then

            Dim connectionStringBuilder As New SqlConnectionStringBuilder(strConnection)

            'if using access token, need to set authentication type
            connectionStringBuilder.Authentication = SqlAuthenticationMethod.NotSpecified
            ret = New SqlConnection(connectionStringBuilder.ToString)

            ret.AccessToken = mstrSqlServerAccessToken
        Else
            ret = New SqlConnection(strConnection)
        End If

        ' The lambda captures ret and fires on every transition to Open, so a connection that is
        ' closed and reopened gets SetArithAbort again.
        AddHandler ret.StateChange, Sub(sender, e)
                                        If (e.CurrentState = ConnectionState.Open) Then SetArithAbort(ret)
                                    End Sub

        Return ret
    End Function

    Public Overrides Function NewQueryAnalyzerConnection(strConnection As String) As DbConnection
        Return Me.NewConnection(strConnection)
    End Function

    Public Overrides Sub SaveDataTableToNewTextDataTableInDataBase(oADOConn As clExecLayer, oDt As DataTable, strTableName As String)

        'Schema wird nicht unterstützt
        If strTableName.Contains(".") Then Throw New mimevel.common.Exceptions.MimevelException(_T("Ein ""."" im Namen der Tabelle ist nicht erlaubt", Nothing))

        ' Checks run in order: no dot, table must not exist, and the name must equal its
        ' BeautifyName form, whose result is offered in the message.
        If (DBLayer.CheckSQLObjectExists(strTableName, oADOConn)) Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Die Tabelle {0} existiert schon.", strTableName))
        If Not BeautifyName(strTableName, True).Equals(strTableName) Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Ungültiger Tabellenname. Der Name {0} wäre gültig.", BeautifyName(strTableName, True)))


        Dim lstCols As New List(Of String)

        For Each oColumn As DataColumn In oDt.Columns
            ' Doubling "]" keeps names inside bracket quoting, e.g. "a]b" becomes [a]]b]; every
            ' column is created as nvarchar(max) whatever its DataTable type.
            lstCols.Add(" [" + oColumn.ColumnName.Replace("]", "]]") + "] [nvarchar] (max) ")
        Next

        oADOConn.Execute("CREATE TABLE dbo." + strTableName + " (" + String.Join(", ", lstCols.ToArray()) + " ) ", True, -1, True)
        Dim sqlBC As New SqlBulkCopy(oADOConn.Connection)
        sqlBC.DestinationTableName = strTableName
        Try
            ' A failed bulk copy is shown through ShowError rather than rethrown, so the created
            ' table remains, possibly empty or partly filled.
            sqlBC.WriteToServer(oDt)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Function GetSqlConnectionString() As String
        Dim strADOConnection = Me.GetDSN()

        ' Strips a leading OLE DB provider prefix, compared case-insensitively, so
        ' SqlConnectionStringBuilder can parse the rest, e.g. "Provider=SQLOLEDB;Data Source=x"
        ' leaves "Data Source=x".
        For Each prov As String In New String() {
            "provider=sqloledb.1;",
            "provider=sqloledb;"
        }
            If strADOConnection.ToLower() Like prov.ToLower() & "*" Then
                strADOConnection = mdToolsPrivate.Mid(strADOConnection, Len(prov) + 1, Integer.MaxValue)
            End If
        Next
        Return strADOConnection
    End Function

    Public Overrides Function ConnectedDB() As String
        Dim oSB As New SqlConnectionStringBuilder(GetSqlConnectionString)
        Return oSB.InitialCatalog
    End Function

    Public Overrides Function NewCommand() As DbCommand
        Return New SqlCommand
    End Function

    Public Overrides Function NewCommand(strSQL As String, oConn As DbConnection) As DbCommand
        Return New SqlCommand(strSQL, oConn)
    End Function

    Public Overrides Function NewDataAdapter() As DbDataAdapter
        Return New SqlDataAdapter
    End Function

    Public Overrides Function NewParameter() As DbParameter
        Return New SqlParameter
    End Function

    Public Overrides Function NewParameter(strParameterName As String, oObj As Object) As DbParameter
        Return New SqlParameter(strParameterName, oObj)
    End Function

    Friend Sub PrepareAuthToken()

        Dim strADOConnection = GetSqlConnectionString()

        Dim oSB As New SqlConnectionStringBuilder(strADOConnection)

        ' Only interactive Entra ID authentication triggers the token flow; any other method
        ' leaves the token unset.
        If oSB.Authentication = SqlAuthenticationMethod.ActiveDirectoryInteractive Then
            'Check for Auth Token in SQL Connection
            Dim cts As New CancellationTokenSource(300000)
            Dim frm As New frmCancelActionForm(SoftwareName & " - " & _T("EntraID Anmeldung", Nothing), _T("Bitte setzen sie den Login im Web Browser fort", Nothing), cts)
            frm.Show()

            ' The token is stored only after the user and groups are fetched and passed to
            ' InitFromEntraIDUser, so a failure in an earlier step leaves it Nothing.
            Dim oTask = Task.Run(Async Function()
                                     Dim lst = Await GetUserAndGroupsAsync(oSB.UserID, Settings.AzureTenantID, cts.Token)
                                     mdActiveDirectory.InitFromEntraIDUser(lst.Item1, lst.Item2, lst.Item3, lst.Item4)
                                     Dim u = Await GetSqlAuthTokenAsync().ConfigureAwait(True)
                                     mstrSqlServerAccessToken = u
                                 End Function)

            oSB.Authentication = SqlAuthenticationMethod.NotSpecified

            ' Waits up to 5 * 60 * 1000 = 300000 ms while processing events so the form stays
            ' responsive.
            WaitWithEvents(oTask, 5 * 60 * 1000)

            ' The form is closed and disposed after the wait whether or not a token was obtained.
            frm.Close()
            frm.Dispose()
        End If
    End Sub

End Class
