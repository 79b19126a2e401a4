' Builds an orchestrator agent whose one tool, generate_sql_agent, hands the conversation to
' GenerateSqlAgent and returns that agent's reply text. GetServer registers the tool. GetClient
' wraps the server in an MCPClient that answers each request through GetOrchestratorAnswer and
' turns each AgentResponse into its reply string. Run builds a fresh server and client on every
' call and runs the task.
Imports mimevel.apiclient.mimevelLlm.llm.pub.chat
Imports mimevel.apiclient.mimevelLlm
Imports mimevel.apiclient.mimevelLlm.models.AgentResponse
Public Class AgentOrchestratorAgent

  Public Shared Function GetServer() As MCPServer
    Dim agent = New MCPServer

    agent.RegisterTool("generate_sql_agent",
                        "KI-Agent, der SQL-Abfragen generiert und Fragen dazu beantwortet, basierend auf unserem Datenbankschema.",
                        Nothing,
                        Function(args As Dictionary(Of String, Object)) As String
                          ' The caller must supply the conversation under the key "messages" as a
                          ' Message array; if the key is missing, the dictionary lookup throws.
                          Dim messages As mimevel.apiclient.openai.models.Message() = args("messages")
                          Dim client = GenerateSqlAgent.GetClient()
                          ' The nested SQL agent run is capped at 100 iterations, whatever
                          ' nMaxIterations the orchestrator itself was given.
                          Return client.RunTask(messages, 100).content
                        End Function,
                        True)

    Return agent
  End Function
  Public Shared Function GetClient() As MCPClient(Of mimevel.apiclient.mimevelLlm.models.AgentResponse)
    Dim server = AgentOrchestratorAgent.GetServer()
    Return New MCPClient(Of mimevel.apiclient.mimevelLlm.models.AgentResponse)(server,
                          Function(request As Request) As mimevel.apiclient.mimevelLlm.models.AgentResponse
                            ' You can customize the LLM request here, e.g. by adding options
                            Dim llm = New MimevelLlmClient(New Dictionary(Of String, Object), "mimevel")
                            Return llm.GetOrchestratorAnswer(request)
                          End Function,
                            Function(response As mimevel.apiclient.mimevelLlm.models.AgentResponse) As String
                              ' Provide a string representation of the response
                              Return response.reply
                            End Function)
  End Function
  Public Shared Function Run(messages As mimevel.apiclient.openai.models.Message(), Optional nMaxIterations As Integer = 100) As mimevel.apiclient.openai.models.Message
    Return AgentOrchestratorAgent.GetClient.RunTask(messages, nMaxIterations)
  End Function
End Class
