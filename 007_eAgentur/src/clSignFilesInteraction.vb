' Collects files into a signature definition, lets the user review them in a custom form dialog
' and then creates the signatures through clSignatureService. Callers either add files one at a
' time with AddFileToSign or assign SignDefinition before the task runs. WorkAsync fails if
' neither gave any file. The service result stays readable through CreateResult after the run.
Imports eAgentur.xtbl
Imports eAgentur.clSignatureService

<TableID("98")>
Public Class clSignFilesInteraction
	Inherits clInteractionTask

	Private moSignDefinition As clSignDefinition
	Private moSignatureResult As clSignatureCreateResult

	Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
		MyBase.New(oProgress, ri)
	End Sub


	''' <summary>
	''' The definition is created on the first call only, so later calls add to the same definition.
	''' </summary>
	Public Sub AddFileToSign(oFileToSign As clSignatureDefinition)
		If moSignDefinition Is Nothing Then
			moSignDefinition = New clSignDefinition(DataBlock)
		End If

		moSignDefinition.AddFileToSign(oFileToSign)
	End Sub

	Public Property SignDefinition As clSignDefinition
		Get
			Return moSignDefinition
		End Get
		Set
			moSignDefinition = Value
		End Set
	End Property

	Public ReadOnly Property CreateResult As clSignatureCreateResult
		Get
			Return moSignatureResult
		End Get
	End Property

	Protected Overrides Function ProgressMax() As Integer
		' There is one progress step per file, with a floor of one. For example, three files give
		' 3 and no definition gives 1.
		Return Math.Max(1, If(moSignDefinition Is Nothing, 0, moSignDefinition.SignatureDefinitions.Length))
	End Function

	Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
		If moSignDefinition Is Nothing OrElse moSignDefinition.SignatureDefinitions.Length = 0 Then
			Progress.AddError(_TF("Es müssen Dateien zum Signieren übergeben worden sein"))
			Return False
		End If

		Dim oRes As Object = Nothing
		' The dialog must run on the main thread. The delegate writes oRes there, and this worker
		' polls every 100 ms until it holds a value.
		InvokeInMainThread(
		Sub()
			Dim oFrm As New frmCustomFormDialog(DataBlock, "Zusatzfunktionen_ViewSignatureTask", _T("Dateien signieren", Nothing), "", False, False, Nothing, False, False)
			Dim oVals As New Dictionary(Of String, Object)
			oVals.Add("SignDefinition", moSignDefinition)


			' The form receives the definition under the key "SignDefinition" and is filled
			' against the identifier of the MN row.
			oRes = oFrm.ShowAndFill(DataBlock.GetRow(MN.Table, False).Identifier, True, oVals, Nothing)
		End Sub, False)

		Do While oRes Is Nothing
			Threading.Thread.Sleep(100)
		Loop

		' Only a DialogResult of OK continues to signing. Any other value or result type returns
		' False.
		If TypeOf oRes Is DialogResult Then
			If CType(oRes, DialogResult) = DialogResult.OK Then
				Try
					Dim oCreate = New clSignatureService(DataBlock)

					moSignatureResult = Await oCreate.CreateSignatureAsync(Progress, moSignDefinition)

					Do Until moSignatureResult IsNot Nothing
						Threading.Thread.Sleep(100)
						If Progress.UserTerminated Then
							Return False
						End If
					Loop

					' The task succeeds only when the service reports the signatures as created.
					' Exceptions are logged and turned into False.
					Return moSignatureResult.Created

				Catch ex As Exception
					LogException("SignInteraction:Work", ex)
					Return False
				End Try
			Else
				Return False
			End If
		Else
			Return False
		End If
	End Function
End Class
