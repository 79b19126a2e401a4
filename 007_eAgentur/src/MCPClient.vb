' Runs an agent loop: the conversation is sent repeatedly to a caller-supplied LLM function, and
' each tool call the model requests is executed through an MCPServer, with its result appended
' before the next call. Two lists are kept. The one sent to the model also carries the tool
' catalogue and the information prompt, while the other holds only the caller's messages plus tool
' results. The loop stops when the model reports it is finished, when a subagent tool returns, or
' when the iteration limit forces one last summarising call.
Imports mimevel.apiclient
Imports mimevel.apiclient.mimevelLlm.models
Imports mimevel.apiclient.mimevelLlm.llm.pub.chat
Imports mimevel.apiclient.openai.models

''' <summary>
''' The response type is generic, so the caller decides how the LLM is called and how text is taken
''' out of a response; only finished and tools are read here directly.
''' </summary>
Public Class MCPClient(Of TResponse As mimevelLlm.models.AgentResponse)
	Private ReadOnly oServer As MCPServer
	Private ReadOnly fnCallLlm As Func(Of mimevelLlm.llm.pub.chat.Request, TResponse)
	Private ReadOnly fnGetMessageContent As Func(Of TResponse, String)

	Public Sub New(server As MCPServer, callLlm As Func(Of mimevelLlm.llm.pub.chat.Request, TResponse), getMessageContent As Func(Of TResponse, String))
		oServer = server
		fnCallLlm = callLlm
		fnGetMessageContent = getMessageContent
	End Sub


	''' <summary>
	''' With nMaxIterations = 3 the model is called at most four times, three in the loop plus the
	''' final one; with 0 or less the loop body never runs and only the final call is made.
	''' </summary>
	Public Function RunTask(messages As openai.models.Message(), Optional nMaxIterations As Int32 = 100) As openai.models.Message
		Dim conversation As List(Of openai.models.Message) = New List(Of openai.models.Message)(messages),
			fullContext As List(Of openai.models.Message) = New List(Of openai.models.Message)(messages)
		oServer.GetTools()

		' These two assistant messages go only into conversation, so the model sees them on every
		' call, but tools never receive them.
		conversation.Add(New openai.models.Message With {.role = "assistant", .content = oServer.GetToolsAsString()})
		conversation.Add(New openai.models.Message With {.role = "assistant", .content = oServer.GetInformationPrompt()})

		For i As Int32 = 1 To nMaxIterations
			Dim oRequest As mimevelLlm.llm.pub.chat.Request = New mimevelLlm.llm.pub.chat.Request() With {.messages = conversation.ToArray()}

			ShowInfo("LLM wird gecallt!")
			Dim response As TResponse = fnCallLlm(oRequest)

			If response.finished Then
				Return New openai.models.Message With {.role = "assistant", .content = fnGetMessageContent(response)}
			End If

			If response.tools.Count > 0 Then
				ShowInfo("Tools werden benutzt!")
			End If

			Dim strResult As String
			For Each oToolCall In response.tools
				' Tools get fullContext, meaning the original messages plus earlier tool results;
				' a KeyNotFoundException for an unknown tool name is not caught and leaves
				' RunTask.
				Dim oToolResult = oServer.ExecuteTool(oToolCall, fullContext.ToArray)
				strResult = oToolResult.Item1
				' Any tool calls later in the same response are not executed once this returns.
				If oToolResult.Item2 Then
					'Wenn der zweite Wert 'True' ist, wird der resultierende LLM-Run beendet und das Ergebnis in die Hauptkonversation übertragen
					Return New openai.models.Message With {.role = "assistant", .content = strResult}
				End If

				' The result is prefixed with the tool name so the model can match results to
				' calls; it is added to both lists so tools called later also see it.
				Dim oResultMessage As New openai.models.Message With {.role = "assistant", .content = $"Tool Call {oToolCall.name}: {strResult}"}
				conversation.Add(oResultMessage)
				fullContext.Add(oResultMessage)
			Next
		Next

		' Only reached when no iteration finished or was handed off; the whole accumulated
		' conversation plus this instruction goes into one last call.
		Dim finalresponseMessage As openai.models.Message = New openai.models.Message With {.role = "assistant", .content = "Dies ist dein finaler LLM-Aufruf für diese Aufgabe. Erstelle eine Antwort, die eine Nachricht für den Benutzer enthält und, falls möglich, eine Lösung für die gegebene Aufgabe.
			Wenn keine Lösung möglich ist, fasse deinen aktuellen Fortschritt zusammen und erkläre, was noch zu tun ist, und frage den Benutzer, ob du fortfahren sollst!
			Nur die Nachricht, die du jetzt erstellst, wird in den finalen Kontext übernommen. Nicht die vorherige Agenten-Konversation."}
		conversation.Add(finalresponseMessage)

		Dim orequest2 = New mimevelLlm.llm.pub.chat.Request() With {.messages = conversation.ToArray}
		' Finale Stufe: Erstelle eine prägnante Nachricht an den Benutzer
		Dim finalresponse = fnCallLlm(orequest2)

		Return New openai.models.Message With {.role = "assistant", .content = fnGetMessageContent(finalresponse)}
	End Function

End Class
