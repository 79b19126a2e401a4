' Holds the tools and background text an agent loop offers to the model. Tools are registered
' under a name, listed as plain text for the prompt, and executed by name with the model's
' arguments. Each Tool turns those arguments into a name-to-value dictionary and reports whether
' it is a subagent, which tells the caller to stop its loop.
Imports mimevel.apiclient

Public Class MCPServer
	Private strInformationPrompt As String = ""
	Private dictTools As Dictionary(Of String, Tool) = New Dictionary(Of String, Tool)()
	Public Sub New()

	End Sub

	''' <summary>
	''' Each call appends a line, so the text grows cumulatively; after AddInformationPrompt("A") it
	''' is an empty line followed by "A" and a line break, because the initial empty string is
	''' appended too.
	''' </summary>
	Public Sub AddInformationPrompt(strInformation As String)
		Dim sb As New System.Text.StringBuilder()
		sb.AppendLine(strInformationPrompt)
		sb.AppendLine(strInformation)
		strInformationPrompt = sb.ToString
	End Sub

	Public Function GetInformationPrompt() As String
		Return strInformationPrompt
	End Function


	Public Function GetTools() As Dictionary(Of String, Tool)
		Return dictTools
	End Function

	Public Function GetToolsAsString() As String
		If dictTools Is Nothing Then Return "Keine Tools vorhanden!"

		Dim sb = New System.Text.StringBuilder()
		sb.AppendLine("> Tools:")
		For Each tool In dictTools.Values
			sb.AppendLine($"Tool: {tool.strName}")
			sb.AppendLine($"Description: {tool.strDescription}")
			sb.AppendLine("Parameters:")
			If tool.dictParameters IsNot Nothing Then
				For Each param In tool.dictParameters
					' param.Value is a Type, so the model sees its string form, e.g.
					' "System.String".
					sb.AppendLine($"  - {param.Key}: {param.Value}")
				Next
			Else
				sb.AppendLine("  - none")
			End If
			sb.AppendLine()
		Next

		Return sb.ToString
	End Function

	Public Sub RegisterTool(name As String, description As String, parameters As Dictionary(Of String, Type), execute As Func(Of Dictionary(Of String, Object), String), Optional isSubagent As Boolean = False)
		' Assigning through the indexer replaces any tool already registered under the same name
		' instead of throwing.
		dictTools(name) = New Tool(name, description, parameters, execute, isSubagent)
	End Sub

	Public Function ExecuteTool(oToolCall As mimevelLlm.models.ToolCall, messages As openai.models.Message()) As (String, Boolean)
		If Not dictTools.ContainsKey(oToolCall.name) Then
			Throw New KeyNotFoundException($"Tool '{oToolCall.name}' not found")
		End If
		Return dictTools(oToolCall.name).RunTool(oToolCall.arguments, messages)
	End Function

End Class

Public Class Tool
	Public Property strName As String
	Public Property strDescription As String
	Public Property dictParameters As Dictionary(Of String, Type)
	Public Property oExecute As Func(Of Dictionary(Of String, Object), String)
	Public Property bIsSubagent As Boolean

	Public Sub New(name As String, description As String, parameters As Dictionary(Of String, Type), execute As Func(Of Dictionary(Of String, Object), String), isSubagent As Boolean)
		Me.strName = name
		Me.strDescription = description
		Me.dictParameters = parameters
		Me.oExecute = execute
		Me.bIsSubagent = isSubagent
	End Sub

	Public Function RunTool(lstToolArguments As List(Of mimevelLlm.models.ToolArgument), messages As openai.models.Message()) As (String, Boolean)
		Dim dictParams = New Dictionary(Of String, Object)
		' A subagent receives only the conversation under the key "messages"; the model's
		' arguments are ignored.
		If bIsSubagent Then
			dictParams("messages") = messages
		Else
			For Each toolArg In lstToolArguments
				' If an argument name repeats, the last value wins.
				dictParams(toolArg.name) = toolArg.value
			Next
		End If

		' The dictionary is passed as the delegate's single argument; CStr turns a Nothing result
		' into an empty string.
		Dim result = oExecute.DynamicInvoke(dictParams)
		Return (CStr(result), Me.bIsSubagent)
	End Function
End Class
