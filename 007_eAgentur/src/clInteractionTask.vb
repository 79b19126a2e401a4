' Abstract base for interaction tasks that load one data row and run asynchronous work under a
' progress callback. The constructor extends the progress maximum by the subclass's ProgressMax
' and loads the row for the given identifier into a new data block. Run executes the subclass's
' WorkAsync on a separate thread while the caller waits on an event, then reports success and
' disposes Progress. Factory finds a subclass by a name derived from its type name and constructs
' it through reflection. Dialogs shown through ShowUserActionAsync carry the shared Steps list and
' the current step index, which IncrementStep advances.
Imports mimevel.common.Exceptions

Public MustInherit Class clInteractionTask
    Implements IDisposable

    Public Progress As clProgressCallback
    Public DataBlock As clDataBlock
    Public RowIdentifer As clRowIdentifier
    Public Row As clRowData


    Public Steps As List(Of clUserInteraction.clInteractionStep)

    Public SuccessTitle As String
    Public ErrorTitle As String

    Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
        Progress = oProgress
        ' ProgressMax is called from the base constructor, before a subclass's field initializers
        ' and constructor body run, so overrides must not rely on subclass state.
        Progress.ProgressMax = Progress.Progress + ProgressMax()
        RowIdentifer = ri
        DataBlock = clDataEngine.GetNewDataBlock("clInteraction")
        ' Without an identifier, Row stays Nothing.
        If RowIdentifer IsNot Nothing Then
            Row = DataBlock.QueryRow(RowIdentifer, False)
        End If
    End Sub

    Protected MustOverride Function ProgressMax() As Integer

    Protected MustOverride Function WorkAsync() As Task(Of Boolean)

    Public Sub Run()

        Dim bSuccess As Boolean = False

        ' Run refuses to start any work unless a user action handler is present.
        If Progress.HasUserActionHandler = False Then

            Throw New mimevel.common.Exceptions.MimevelException("Useractions not enabled")

        End If

        Try
            Dim evEvent As New Threading.ManualResetEvent(False)
            ' Result blocks the worker thread until WorkAsync finishes. A failure is added to
            ' Progress and leaves bSuccess False. The event is set in every case, so the waiting
            ' thread always resumes.
            Dim workerThread As New Threading.Thread(Sub()
                                                         Try
                                                             bSuccess = WorkAsync().Result
                                                         Catch ex As Exception
                                                             Progress.AddException(ex)
                                                         End Try

                                                         evEvent.Set()
                                                     End Sub)


            workerThread.Start()
            evEvent.WaitWithEvents(-1)

        Catch ex As Exception
            Progress.AddException(ex)
        End Try

        ' Done is reached even after an exception, reporting False in that case.
        Progress.Done(bSuccess)

        Progress.Dispose()
    End Sub

    Public Property Result As Object

    ''' <summary>
    ''' Only references are released here; Progress and DataBlock are not disposed by this method.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then

                Progress = Nothing
                DataBlock = Nothing
                RowIdentifer = Nothing
                Row = Nothing

            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Attribute for marking properties as task inputs, with a comment, an optional flag and a
    ''' default value.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class InputValue
        Inherits Attribute


        Public Comment As String
        Public IsOptional As Boolean
        Public DefaultValue As Object
        Public Sub New(Optional strComment As String = "", Optional bIsOptional As Boolean = False, Optional oDefaultValue As Object = Nothing)
            Comment = strComment
            IsOptional = bIsOptional
            DefaultValue = oDefaultValue
        End Sub
    End Class

    Public Shared Function Factory(strInteractionName As String, oProgress As clProgressCallback, strId As String, strOwner As String, Optional listParams As Object() = Nothing) As clInteractionTask
        Dim oType As Type = Nothing

        ' Lookup is case-insensitive because names are lowercased on both sides. An unknown name
        ' leaves oType as Nothing.
        GetAvailableInteractions().TryGetValue(strInteractionName.ToLower(), oType)

        If oType IsNot Nothing Then
            ' Constructor arguments are the progress callback, a row identifier built from id,
            ' owner and the type's table ID, then any extra parameters. The subclass needs a
            ' constructor that accepts this sequence.
            Dim listArgs As New List(Of Object)({oProgress, New clRowIdentifier(strId, strOwner, TableID.GetTableID(oType))})
            If listParams IsNot Nothing AndAlso listParams.Length > 0 Then
                listArgs.AddRange(listParams)
            End If



            Return oType.InvokeMember("New", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, listArgs.ToArray())
        Else
            Throw New MimevelException($"Interaction {strInteractionName} not found.")
        End If

    End Function

	Public Shared Function GetAvailableInteractions() As Dictionary(Of String, Type)
		' Filled once on the first call and reused afterwards. If it is still empty, every call
		' rescans the assembly.
		Static dictInteractions As New Dictionary(Of String, Type)
		If dictInteractions.Count = 0 Then
			Dim tTypes As Type() = Reflection.Assembly.GetExecutingAssembly().GetTypes()

			For Each t As Type In tTypes

				If (t.IsSubclassOf(GetType(clInteractionTask))) Then
					' Example: "clOrderInteraction" becomes "clorderinteraction", then
					' "orderinteraction", then "order". 11 is the length of "interaction". A later
					' type with the same key replaces the earlier one.
					Dim strInteractionID As String = t.Name.ToLower()

					If strInteractionID.StartsWith("cl") Then
						strInteractionID = strInteractionID.Substring(2)
					End If

					If strInteractionID.EndsWith("interaction") Then
						strInteractionID = strInteractionID.Substring(0, strInteractionID.Length - 11)
					End If

					dictInteractions(strInteractionID) = t
				End If

			Next
		End If

        Return dictInteractions
    End Function

    ''' <summary>
    ''' Index of the current step, passed to the dialog only when Steps is set.
    ''' </summary>
    Dim CurrentStep As Integer = 0
    Friend Function ShowUserActionAsync(oUserAction As clUserInteraction) As Task(Of DialogResult)

        If Steps IsNot Nothing Then
            oUserAction.Steps = Steps
            oUserAction.CurrentStep = CurrentStep
        End If

        Return Progress.ShowUserActionAsync(oUserAction)
    End Function

    Friend Sub IncrementStep()
        CurrentStep += 1
    End Sub


    Private disposedValue As Boolean
End Class
