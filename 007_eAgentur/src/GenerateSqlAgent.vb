' Assembles an SQL-generation agent. Its server carries an information prompt that lists every
' entry of mdGlobals.TableMap with its ID, SQL name and description, and it has two tools: one
' returns a CREATE TABLE statement and one lists join paths between two tables. GetClient pairs
' that server with a request function that calls the LLM client's GenerateSql, and with a
' formatter that prints the reply followed by any SQL. Run and the orchestrator's tool build a new
' server on each call, so the table list reflects TableMap at that moment.
Imports System.Text
Imports mimevel.apiclient.mimevelLlm.llm.tools.sql.Response
Imports mimevel.apiclient.mimevelLlm.llm.pub.chat
Imports mimevel.apiclient.mimevelLlm
Public Class GenerateSqlAgent

  ''' <summary>
  ''' Creates and returns the MCP server instance configured with SQL generation tools.
  ''' </summary>
  Public Shared Function GetServer() As MCPServer
    Dim agent = New MCPServer
    Dim descriptionBuilder As New StringBuilder
    descriptionBuilder.AppendLine("> All Tables + Descriptions")
    ' Each table adds one line such as "Table-ID: X - SQL-Table-Name: Y - Description: Z", with
    ' the description looked up by table ID.
    For Each tableEntry In mdGlobals.TableMap.Values
      descriptionBuilder.AppendLine($"Table-ID: {tableEntry.TableID} - SQL-Table-Name: {tableEntry.SQLTableName} - Description: {mdFieldmap.GetTableDescription(tableEntry.TableID)}")
    Next
    agent.AddInformationPrompt(descriptionBuilder.ToString())

    ' Register get create table tool
    agent.RegisterTool("get_create_table_statement", "Generates a SQL CREATE TABLE statement, optionally including comments",
                    New Dictionary(Of String, Type) From {
                        {"tableName", GetType(String)},
                        {"addComments", GetType(Boolean)}
                    },
                    Function(args As Dictionary(Of String, Object)) As String
                      Dim tableName As String = args("tableName")
                      Dim addComments As Boolean = args("addComments")
                      ' Each tool call creates its own data block, with a new clCache and the data
                      ' engine registered under "clModelContextProtocol", plus a DB function layer
                      ' over it.
                      Dim DB As New clDataBlock(mdGlobals.DataEngineFactory("clModelContextProtocol"), New clCache, "clModelContextProtocol")
                      Dim DBFunc As New clExecLayer.clDBFunctions(DB.ExecLayer)
                      Return DBFunc.GetCreateTableStatement(tableName, addComments, Nothing)
                    End Function, False)

    agent.RegisterTool("estimate_join_chain", "Finds possible join path between 2 tables",
                     New Dictionary(Of String, Type) From {
                         {"fromTableId", GetType(String)},
                         {"toTableId", GetType(String)},
                         {"maxDepth", GetType(Integer)}
                     },
                     Function(args As Dictionary(Of String, Object)) As String
                       Dim fromTableId As String = args("fromTableId")
                       Dim toTableId As String = args("toTableId")
                       ' An argument longer than two characters is taken as a full table name and
                       ' mapped to its ID through TableIDbyFullName. One of two characters or
                       ' fewer is used as the ID directly. For example, a two-letter ID goes
                       ' straight into TableMap.Item, while a longer name is resolved first.
                       Dim tableMapEntryFrom As mdFieldmap.TableMap.Entry = mdGlobals.TableMap.Item(If(fromTableId.Length > 2, mdGlobals.TableMap.TableIDbyFullName(fromTableId), fromTableId))
                       Dim tableMapEntryTo As mdFieldmap.TableMap.Entry = mdGlobals.TableMap.Item(If(toTableId.Length > 2, mdGlobals.TableMap.TableIDbyFullName(toTableId), toTableId))
                       ' maxDepth is listed as a parameter but may be absent, in which case the
                       ' search depth is 3; the Object value is converted implicitly to Integer.
                       Dim maxDepth As Integer = If(args.ContainsKey("maxDepth"), args("maxDepth"), 3)
                       Dim chains = tableMapEntryFrom.EstimateJoinChains(tableMapEntryTo, maxDepth)
                       ' When there is no chain, either Nothing or an empty result, the tool
                       ' returns a German "no join chain found" text naming the resolved IDs and
                       ' the depth, so the model sees the failed search as a normal answer.
                       If chains Is Nothing OrElse Not chains.Any() Then
                         Return $"estimate_join_chain (from: {tableMapEntryFrom.TableID}, to: {tableMapEntryTo.TableID}, maxDepth: {maxDepth}): Keine Join-Chain gefunden!"
                       End If

                       Dim sb As New StringBuilder
                       Dim iChain As Integer = 1
                       ' Chains are numbered from 1. Each join is written as an INNER JOIN on
                       ' Table2's SQL table name with the join's own SQL as the ON condition, and
                       ' a blank line separates chains.
                       For Each chain In chains
                         sb.AppendLine($"> Join-Chain {iChain} from {tableMapEntryFrom.TableID} to {tableMapEntryTo.TableID}")
                         For Each joinEntry In chain
                           sb.AppendLine($"Join: {joinEntry.Table1} -> {joinEntry.Table2}: " &
                                         $"INNER JOIN {mdGlobals.TableMap.Item(joinEntry.Table2).SQLTableName} ON {joinEntry.SQL()}")
                         Next
                         sb.AppendLine()
                         iChain += 1
                       Next
                       Return sb.ToString()

                     End Function, False)

    ' Return the configured server instance
    Return agent
  End Function

  Public Shared Function GetClient() As MCPClient(Of mimevel.apiclient.mimevelLlm.llm.tools.sql.Response)
    Dim server As MCPServer = GetServer()
    Return New MCPClient(Of mimevel.apiclient.mimevelLlm.llm.tools.sql.Response)(server,
                          Function(request As Request) As mimevel.apiclient.mimevelLlm.llm.tools.sql.Response
                            ' You can customize the LLM request here, e.g. by adding options
                            Dim llm = New MimevelLlmClient(New Dictionary(Of String, Object), "mimevel")
                            Return llm.GenerateSql(request)
                          End Function,
                            Function(response As mimevel.apiclient.mimevelLlm.llm.tools.sql.Response) As String
                              ' The reply comes first, and the fenced sql block is added only when
                              ' response.sql is non-empty by mdTools.IsNotEmpty.
                              Dim retValue As New System.Text.StringBuilder
                              retValue.AppendLine(response.reply)
                              If mdTools.IsNotEmpty(response.sql) Then
                                retValue.AppendLine("```sql")
                                retValue.AppendLine(response.sql)
                                retValue.AppendLine("```")
                              End If
                              Return retValue.ToString()
                            End Function)
  End Function
  Public Shared Function Run(messages As mimevel.apiclient.openai.models.Message(), Optional nMaxIterations As Integer = 100) As mimevel.apiclient.openai.models.Message
    Return GetClient.RunTask(messages, nMaxIterations)
  End Function
End Class
