' Defines the base classes that compiled scripts derive from, together with the argument objects
' handed to their hooks and the IScript contract the host calls through. A host fills a script
' with AddObject. AddObject stores each value in a shared name-to-object dictionary and lets
' subclasses copy known names into typed fields; Reset empties them again. Calls arrive by name
' through the shared Run. Run resolves a public method by reflection against the runtime types of
' the arguments, invokes it, and turns failures into script exceptions and error dialogs. The vb
' helper carries the data block that DataBlock, XT and RunMethod work with, so it has to be
' registered before those are used.
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports eAgentur.Net.Tools
Imports Newtonsoft.Json
Imports mimevel.common.Exceptions

Partial Public Module mdBaseScripts

  ''' <summary>
  ''' Base for most script classes. It holds the injected objects, the vb helper and the FetchData
  ''' callback, and implements the reflective dispatch shared by Run, RunMethod and FunctionExists.
  ''' Subclasses override AddObject and Reset to mirror extra names into typed fields, and call the
  ''' base versions so the dictionary and vb stay in step.
  ''' </summary>
  Public Class BaseScript
    Implements IScript, IDisposable
    ''' <summary>
    ''' When False, the general script-error branch of Run still throws but shows no error dialog
    ''' first; API client failures are shown regardless of this flag.
    ''' </summary>
    Public Property ShowErrors As Boolean = True Implements IScript.ShowErrors
    ''' <summary>
    ''' Every object handed over by the host, keyed by name; AddObject replaces an existing key
    ''' rather than duplicating it, and subclasses such as BaseNewsletter read their settings
    ''' straight from it.
    ''' </summary>
    Protected [var] As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Calling Remove before Add turns a repeated name into a replacement, since Add alone would
    ''' throw on an existing key. The names vb and fetchdata are also copied into their typed
    ''' fields, and DirectCast throws if such a value has another type.
    ''' </summary>
    Public Overridable Sub AddObject(name As String, val As Object) Implements IScript.AddObject
      [var].Remove(name)
      [var].Add(name, val)
      If name.EqualsCI("vb") Then vb = DirectCast(val, clVBA)
      If name.EqualsCI("fetchdata") Then FetchData = DirectCast(val, FetchDataDelegate)
    End Sub

    ''' <summary>
    ''' Sends each pair through the overridable AddObject, so subclass field mapping applies to bulk
    ''' registration exactly as it does to single calls.
    ''' </summary>
    Public Sub AddObjects(additionalObjects As Dictionary(Of String, Object))
      For Each kvp As KeyValuePair(Of String, Object) In additionalObjects
        AddObject(kvp.Key, kvp.Value)
      Next
    End Sub

    ''' <summary>
    ''' Script helper that carries the current data block; RunMethod re-points it before each
    ''' invocation and the DataBlock property reads through it.
    ''' </summary>
    Public vb As clVBA = Nothing

    ''' <summary>
    ''' Yields Nothing until a vb helper has been registered, in which case XT passes Nothing on as
    ''' the data block.
    ''' </summary>
    Public ReadOnly Property DataBlock As clDataBlock
      Get
        Return vb?.GetDataBlock()
      End Get
    End Property

    ''' <summary>
    ''' Signature for resolving a field name to a value; XT hands the callback on to the text
    ''' evaluation when it is given no explicit arguments.
    ''' </summary>
    Public Delegate Function FetchDataDelegate(strField As String) As Object
    Public FetchData As FetchDataDelegate

    ''' <summary>
    ''' Empties the registered objects and drops vb so a reused instance starts without them; the
    ''' FetchData field keeps its last value.
    ''' </summary>
    Public Overridable Sub Reset() Implements IScript.Reset
      [var].Clear()
      vb = Nothing
    End Sub

#Region "Conversions"

    ''' <summary>
    ''' Date and Today both return the current date at midnight, while Now keeps the time of day;
    ''' for example, at 14:30 Today gives 00:00 of the same day.
    ''' </summary>
    Public Shared Function [Date]() As Date
      Return System.DateTime.Today
    End Function
    Public Shared Function Now() As Date
      Return System.DateTime.Now
    End Function
    Public Shared Function Today() As Date
      Return System.DateTime.Today
    End Function

    ''' <summary>
    ''' True for both an unset reference and a database null, so a value read from a DataRow can be
    ''' tested with one call.
    ''' </summary>
    Public Shared Function IsNull(oIn As Object) As Boolean
      Return (oIn Is Nothing) OrElse (oIn Is System.DBNull.Value)

    End Function

#End Region

    ''' <summary>
    ''' Wertet einen eText-String aus
    ''' </summary>
    ''' <param name="strInput">einzusetzender Text</param>
    ''' <returns>strInput mit Platzhaltern</returns>
    Public Function XT(strInput As String, ParamArray args As Object()) As String
      ' A missing or empty argument list means placeholders are resolved through the FetchData
      ' callback; otherwise the given arguments are used. A ParamArray called with no arguments
      ' arrives as a zero-length array and therefore takes the first branch.
      If (args Is Nothing OrElse args.Length = 0) Then
        Return ExecuteXText(DataBlock, strInput, FetchData)
      Else
        Return ExecuteXText(DataBlock, strInput, args)
      End If

    End Function

    ''' <summary>
    ''' Name-only lookup that lowercases both names and returns the first public method that
    ''' matches, ignoring parameters. With overloads, whichever entry GetMethods lists first wins,
    ''' and Nothing comes back when no name matches.
    ''' </summary>
    Friend Function FindMethod(strProcedure As String) As MethodInfo
      For Each oMethod As MethodInfo In Me.GetType().GetMethods()
        If oMethod.Name.ToLower().Equals(strProcedure.ToLower()) Then Return oMethod
      Next

      Return Nothing

    End Function

    ''' <summary>
    ''' Overload-aware lookup. A candidate must match the name case-insensitively and have exactly
    ''' as many parameters as there are arguments, and each declared parameter type must equal the
    ''' argument's runtime type. A String argument therefore does not match an Object parameter, and
    ''' an Integer does not match Long. Arguments must be non-null, because their runtime type is
    ''' read.
    ''' </summary>
    Friend Function FindMethod(strProcedure As String, ParamArray arrParameters As Object()) As MethodInfo
      For Each oMethod As MethodInfo In Me.GetType().GetMethods()
        If oMethod.Name.ToLower().Equals(strProcedure.ToLower()) Then
          Dim arrParams As ParameterInfo() = oMethod.GetParameters()
          If arrParams.Length = arrParameters.Length Then
            Dim bParameterMissmatch As Boolean = False
            For i As Integer = 0 To arrParams.Length - 1
              If Not arrParams(i).ParameterType.Equals(arrParameters(i).GetType()) Then
                bParameterMissmatch = True
                Exit For
              End If
            Next
            ' Reached only when every position matched; a mismatch moves the search on to the next
            ' method of that name.
            If Not bParameterMissmatch Then Return oMethod

          End If
        End If

      Next

      Return Nothing

    End Function

    ''' <summary>
    ''' Resolves the method by exact argument types and delegates to the MethodInfo overload, so an
    ''' unknown name or signature quietly yields Nothing instead of an error.
    ''' </summary>
    Friend Function RunMethod(oDataBlock As clDataBlock, strFunctionName As String, ParamArray arrParameters As Object()) As Object
      Dim oMethod As MethodInfo = Me.FindMethod(strFunctionName, arrParameters)
      Return RunMethod(oDataBlock, oMethod, arrParameters)

    End Function
    ''' <summary>
    ''' Points vb at the given data block before invoking, so code inside the script works against
    ''' the caller's block, which means vb must already be registered. Exceptions from the invoked
    ''' method reach the caller wrapped in a TargetInvocationException, and ProcessRequest unwraps
    ''' them through InnerException.
    ''' </summary>
    Friend Function RunMethod(oDataBlock As clDataBlock, oMethod As MethodInfo, ParamArray arrParameters As Object()) As Object
      If oMethod Is Nothing Then Return Nothing
      vb.SetDataBlock(oDataBlock)
      Return oMethod.Invoke(Me, arrParameters)
    End Function

    ''' <summary>
    ''' Searches public instance methods and ignores case. When the name is overloaded, GetMethod
    ''' throws an ambiguity exception, which the Catch turns into False.
    ''' </summary>
    Public Function FunctionExists(strFunctionName As String) As Boolean Implements IScript.FunctionExists
      Try
        Return (Me.GetType().GetMethod(strFunctionName,
                       BindingFlags.IgnoreCase Or
                       BindingFlags.Instance Or
                       BindingFlags.Public) IsNot Nothing)
      Catch
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Routes through the shared Run so that instance calls get the same assembly resolution and
    ''' error handling.
    ''' </summary>
    Public Function Run(functionName As String, ParamArray vParams() As Object) As Object Implements IScript.Run
      Return Run(Me, functionName, vParams)
    End Function

    ''' <summary>
    ''' Builds the type list from the arguments and asks reflection for a public instance method
    ''' with exactly those parameter types, ignoring the case of the name. Any failure returns
    ''' Nothing, including a null argument whose type cannot be read or an ambiguous match, and Run
    ''' then reports a method that could not be called.
    ''' </summary>
    Friend Shared Function FindMethod(oScript As Object, strProcedure As String, vParams() As Object) As System.Reflection.MethodInfo
      Try
        Dim types() As Type = vParams.Select(Function(v) v.GetType()).ToArray()
        Return oScript.GetType().GetMethod(strProcedure, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public, Nothing, types, Nothing)
      Catch
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Shared entry point used by both BaseScript and BaseCustomAPIClient. It installs a temporary
    ''' assembly resolver, finds the method by argument types and invokes it with the current thread
    ''' culture. A found method returns its result directly. A missing method, and any exception
    ''' handled below without a Return or rethrow, falls through to the final script exception.
    ''' </summary>
    Public Shared Function Run(oScript As IScript, functionName As String, ParamArray vParams() As Object) As Object
      ' An empty or missing name fails at once, before the resolver is installed.
      If String.IsNullOrEmpty(functionName) Then Throw New clScriptException("Es wurde kein Funktionsname angegeben!", "")

      ' Resolver the runtime consults when a dependency cannot be found while the script runs. It
      ' reads a file next to the script assembly that has the same base name and the extension
      ' .references, with one assembly path per line. It then loads each existing path until one
      ' has the requested simple name; for Script.dll, for example, it reads Script.references.
      Dim resolveHandler As ResolveEventHandler =
        Function(sender As Object, args As ResolveEventArgs) As Assembly
          Dim extraDependencies As String = System.IO.Path.ChangeExtension(oScript.GetType().Assembly.Location, ".references")
          If File.Exists(extraDependencies) Then 'only during system deploy-time
            Dim deps As String() = File.ReadAllLines(extraDependencies)
            For Each dep As String In deps
              If File.Exists(dep) Then
                Try
                  ' LoadFrom is tried on each listed file in turn; a file that fails to load is
                  ' logged, and the loop continues with the next path.
                  Dim ass As Assembly = Assembly.LoadFrom(dep)
                  ' Compares simple names only, so any version of the requested assembly is
                  ' accepted.
                  If ass.GetName().Name.Equals(New AssemblyName(args.Name).Name) Then
                    Return ass
                  End If
                Catch ex As Exception
                  LogError("BaseScripts.Run resolveHandler", ex.Message & " für Assembly " & dep, ex.ToString())
                End Try
              End If
            Next
          End If
          ' Returning Nothing lets the runtime try other resolvers or report the load failure.
          Return Nothing
        End Function

      ' Registered on the process-wide AppDomain event for the duration of this call only; the
      ' Finally block removes it again so handlers do not pile up across calls.
      AddHandler AppDomain.CurrentDomain.AssemblyResolve, resolveHandler
      Try
        Dim oMethodInfo As System.Reflection.MethodInfo = FindMethod(oScript, functionName, vParams)
        If oMethodInfo IsNot Nothing Then
          ' The current thread culture is passed for argument conversion, and a Nothing binder
          ' selects the default binder.
          Return oMethodInfo.Invoke(oScript, BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly, Nothing, vParams, Threading.Thread.CurrentThread.CurrentCulture)
        End If
      Catch e As TargetInvocationException
        ' API client failures are shown with the server response appended and then rethrown
        ' unchanged, without consulting ShowErrors.
        If TypeOf e.InnerException Is mimevel.apiclient.APIClientException Then
          ShowError(e.InnerException, e.InnerException.Message & vbNewLine & DirectCast(e.InnerException, mimevel.apiclient.APIClientException).Response, True)
          Throw e.InnerException
        ElseIf functionName = "Form_DeferredFill" Then
          '#5541 Job abgebrochen. Also immer bei Abbruch die Exception verschlucken.
          If TypeOf e.InnerException Is Threading.ThreadAbortException OrElse TypeOf e.InnerException Is Threading.ThreadInterruptedException Then
            Return Nothing
          End If
        Else
          ' General script errors are traced with the inner message followed by the full wrapped
          ' stack.
          TraceWarn(e.InnerException.Message & vbNewLine & e.ToString())
          Dim ex As clScriptException
          ' A line number from the inner exception's stack yields structured error information
          ' pointing at the script line. Without one, the message and stack are kept as text with
          ' the inner exception attached.
          Dim lineNumber As Integer = GetLineNumberFromException(e)
          If lineNumber > -1 Then
            ex = New clScriptException({New clErrorInformation(e.InnerException.Message, lineNumber, 0, 0, functionName, Nothing)}, functionName)
          Else
            ex = New clScriptException(e.InnerException.Message & vbNewLine & e.ToString(), functionName, e.InnerException)
          End If
          ' The dialog depends on ShowErrors, but the exception is thrown afterwards either way.
          If oScript.ShowErrors Then
            ShowError(ex, _TF("Der Aufruf der Funktion {0} hat einen Scriptfehler verursacht.", functionName), True)
          End If
          Throw ex
        End If

      Catch e As Threading.ThreadAbortException
        ' Abbruch durch Anwender
        Return Nothing
      Catch e As Threading.ThreadInterruptedException
        ' comes from ProgressCallback.WaitHandle.WaitAny in ApplyCore in massaction
        ' Abbruch durch Anwender
        Return Nothing
      Catch ex As Exception
        ' Covers a failure outside the invoked script, such as in reflection itself, which is
        ' shown unless the function is Form_DeferredFill. In both cases execution then passes the
        ' Finally block and reaches the final script exception.
        If functionName = "Form_DeferredFill" Then
          'if the form is closed by User, this is not a error
        Else
          ShowError(ex, _TF("Der Aufruf der Funktion {0} hat einen Fehler verursacht.", functionName), True)
        End If
      Finally
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, resolveHandler
      End Try

      ' Reached both when no method matched and after exceptions handled above without returning;
      ' the logged text is the same in both cases.
      LogError("clScript.Run", "Method " & functionName & " Not found.", Nothing)
      Throw New clScriptException("Methode " & functionName & " konnte nicht aufgerufen werden.", functionName)
    End Function

    Friend Shared Function GetLineNumberFromException(tie As TargetInvocationException) As Integer
      Dim LineNumber As Integer = -1
      ' Passing True asks for file and line information on each frame.
      Dim stack As New Diagnostics.StackTrace(tie.InnerException, True)
      If stack.FrameCount > 0 AndAlso stack.GetFrame(0).GetFileLineNumber() > 0 Then
        LineNumber = stack.GetFrame(0).GetFileLineNumber() - 1
      End If
      Return LineNumber
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
      ' The cleanup runs only once. Afterwards the dictionary is gone, so AddObject and Reset
      ' cannot be used on a disposed instance.
      If Not Me.disposedValue Then
        If disposing Then
          [var].Clear()
          [var] = Nothing
        End If
      End If
      ' Set even when disposing is False, so a later Dispose(True) no longer empties the
      ' dictionary.
      Me.disposedValue = True
    End Sub

    ' Dieser Code wurde von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(ByVal disposing As Boolean) oben ein.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' Progress callback for script controllers whose Start raises OnStart before the base progress
  ''' begins, so listeners are notified first.
  ''' </summary>
  Public Class BaseScriptControllerProgress
    Inherits clProgressCallback

    Public Delegate Sub OnStartEventHandler()
    Public Event OnStart As OnStartEventHandler


    Public Delegate Sub OnInteractionStartEventHandler(oInteraction As clInteractionTask)
    Public Event OnInteractionStart As OnInteractionStartEventHandler

    ''' <summary>
    ''' Message and maximum are set before the event so handlers already read the new values; the
    ''' defaults are a generic message and a maximum of 1.
    ''' </summary>
    Public Overloads Sub Start(Optional strMessage As String = "Aktion wird ausgeführt", Optional nProgressMax As Integer = 1)
      Me.Message = strMessage
      Me.ProgressMax = nProgressMax
      RaiseEvent OnStart()
      MyBase.Start()

    End Sub

    Public Sub New()
      MyBase.New(1)

    End Sub


  End Class

  ''' <summary>
  ''' Basis Class für ScriptControllers
  ''' </summary>
  Public MustInherit Class BaseScriptController
    Inherits BaseScript

    Public Property moProgress As BaseScriptControllerProgress

    ''' <summary>
    ''' Per-request user and application name; InitState fills it from a dictionary, and
    ''' SerializeState turns it into an encrypted string.
    ''' </summary>
    Public Property State As New ScriptControllerState

    ''' <summary>
    ''' Backing field for OnInteractionStart. StartInteraction calls it before starting progress and
    ''' skips it when it is Nothing.
    ''' </summary>
    Private mOnInteractionStartHandler As Action(Of clInteractionTask)

    Public Property OnInteractionStart As Action(Of clInteractionTask)
      Get
        Return mOnInteractionStartHandler
      End Get
      Set(value As Action(Of clInteractionTask))
        mOnInteractionStartHandler = value
      End Set
    End Property

    ''' <summary>
    ''' Raised by ProcessRequest with either the method's result or an error response object, so a
    ''' listener receives one response per request.
    ''' </summary>
    Public Delegate Sub SendResponseEventHandler(sender As BaseScriptController, ByVal endpoint As String, ByVal response As Object)
    Public Event SendResponse As SendResponseEventHandler

    ''' <summary>
    ''' Runs the method named by Endpoint with Payload as its only argument, or with no arguments
    ''' when Payload is Nothing. It then raises SendResponse with the result and returns it.
    ''' RunMethod matches exact runtime types, so the endpoint's single parameter must have the
    ''' payload's exact type. An unknown endpoint gives Nothing as the result rather than an error.
    ''' </summary>
    Public Function ProcessRequest(DataBlock As clDataBlock, Endpoint As String, Payload As Object) As Object

      Try
        Dim oResult As Object
        If Payload IsNot Nothing Then
          oResult = RunMethod(DataBlock, Endpoint, Payload)
        Else
          oResult = RunMethod(DataBlock, Endpoint)
        End If
        RaiseEvent SendResponse(Me, Endpoint, oResult)
        Return oResult
      Catch ex As Exception
        ' Starts with a generic localized message and the inner exception's text as detail. A
        ' ScriptControllerException thrown by the endpoint replaces both with its own Message and
        ' SubMessage and is not logged as a crash.
        Dim Message As String = _T("base_script_controller_error", "Fehler im Controller")
        Dim SubMessage As String = ex.InnerException?.Message
        ' The exact type is compared, so a subclass of ScriptControllerException is treated like
        ' any unexpected error.
        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(ScriptControllerException) Then
          Message = DirectCast(ex.InnerException, ScriptControllerException).Message
          SubMessage = DirectCast(ex.InnerException, ScriptControllerException).SubMessage
        Else
          LogException("BaseScriptController.ProcessMessage", $"Crash on {Endpoint}", ex)
        End If
        ' The error is shown, raised through SendResponse and returned as a response object rather
        ' than rethrown.
        ShowError(Nothing, Message, SubMessage, Nothing, Nothing)
        RaiseEvent SendResponse(Me, Endpoint, New ScriptControllerExceptionResponse(Message, SubMessage))
        Return New ScriptControllerExceptionResponse(Message, SubMessage)
      End Try

    End Function

    ''' <summary>
    ''' Request shape carrying the endpoint name, a JSON payload and a state string.
    ''' </summary>
    Public Class ScriptControllerRequest
      Public Property Endpoint As String
      Public Property Payload As System.Text.Json.JsonDocument
      Public Property State As String
    End Class

    Public Class ScriptControllerState
      Public Property User As String
      Public Property AppName As String

      ''' <summary>
      ''' Copies only the keys that are present, so missing entries keep their current values.
      ''' </summary>
      Public Sub InitState(state As Dictionary(Of String, Object))
        If state.ContainsKey("User") Then Me.User = CStr(state("User"))
        If state.ContainsKey("AppName") Then Me.AppName = CStr(state("AppName"))
      End Sub

      ''' <summary>
      ''' Serialises the object to JSON, encodes the UTF-8 bytes as Base64 and encrypts that text
      ''' with AES keyed by the licence system token. DeserializeState reverses the steps in the
      ''' opposite order, so both sides must work with the same token.
      ''' </summary>
      Public Function SerializeState() As String
        Return clCryptoAPI.EncryptSymmetricAes(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(Me))), mdLicense.GetLicSystemToken())
      End Function

      ''' <summary>
      ''' Decrypts, Base64-decodes and parses the JSON into a loose dictionary, which InitState
      ''' turns back into properties.
      ''' </summary>
      Public Shared Function DeserializeState(strEncryptedState As String) As Dictionary(Of String, Object)
        Dim strDecryptedState As String = clCryptoAPI.DecryptSymmetricAes(strEncryptedState, mdLicense.GetLicSystemToken())
        Dim state As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strDecryptedState)))
        Return state
      End Function

    End Class

    ''' <summary>
    ''' Exception an endpoint throws so that ProcessRequest shows and returns its own message and
    ''' sub-message instead of the generic error.
    ''' </summary>
    Public Class ScriptControllerException
      Inherits System.Exception

      Public Property SubMessage As String

      Public Sub New(strMessage As String)
        Me.New(strMessage, Nothing)
      End Sub

      Public Sub New(strMessage As String, strSubMessage As String)
        MyBase.New(strMessage)
        Me.SubMessage = strSubMessage
      End Sub

    End Class

    ''' <summary>
    ''' Error payload that ProcessRequest both sends and returns when an endpoint fails.
    ''' </summary>
    Public Class ScriptControllerExceptionResponse

      Public Property Message As String
      Public Property SubMessage As String

      Public Sub New(strMessage As String)
        Me.New(strMessage, Nothing)
      End Sub

      Public Sub New(strMessage As String, strSubMessage As String)
        Me.Message = strMessage
        Me.SubMessage = strSubMessage
      End Sub

    End Class

    ''' <summary>
    ''' Runs StartInteraction on a thread-pool thread and returns its task; errors raised by the
    ''' interaction's Run are reported through Ok rather than as a faulted task.
    ''' </summary>
    Public Function StartInteractionAsync(oInteraction As clInteractionTask, Optional oOptions As clStartInteractionOptions = Nothing) As Task(Of clInteractionResult)
      Return Task.Run(Function() Me.StartInteraction(oInteraction, oOptions))
    End Function

    ''' <summary>
    ''' When set, SuccessSubMesage becomes the progress sub-message after a successful run.
    ''' </summary>
    Public Class clStartInteractionOptions
      Public Property SuccessSubMesage As String
    End Class

    ''' <summary>
    ''' Outcome of an interaction: Ok, plus the interaction's Result on success.
    ''' </summary>
    Public Class clInteractionResult
      Public Property Ok As Boolean
      Public Property Result As Object
    End Class


    ''' <summary>
    ''' Notifies the optional start callback, starts the interaction's progress and runs the
    ''' interaction. Errors recorded on the progress count as failure just like a thrown exception.
    ''' Both failure paths set Ok to False, report the item as finished with the error title and add
    ''' the message to the progress errors. The progress is marked done in both outcomes.
    ''' </summary>
    Public Function StartInteraction(oInteraction As clInteractionTask, Optional oOptions As clStartInteractionOptions = Nothing) As clInteractionResult
      If mOnInteractionStartHandler IsNot Nothing Then mOnInteractionStartHandler(oInteraction)
      oInteraction.Progress.Start()
      oInteraction.Progress.Message = _T("interaction_running", "Interaktion ist im Gange")
      Dim oResult As New clInteractionResult

      Try
        oInteraction.Run()
        ' Turning recorded errors into an exception sends them through the same failure handling
        ' as thrown ones.
        If oInteraction.Progress.Errors.Count > 0 Then
          Throw New mimevel.common.Exceptions.MimevelException(oInteraction.Progress.GetErrorMessage())
        End If

        ' The interaction's own titles take precedence over the localized defaults, both here and
        ' for errors below.
        Dim strSuccessTitle As String = If(oInteraction.SuccessTitle, _T("interaction_completed", "Interaktion abgeschlossen"))

        oResult.Result = oInteraction.Result
        oResult.Ok = True
        ' Counts the single step as done before the item-finished notification is fired.
        oInteraction.Progress.Increment(1, Nothing)


        oInteraction.Progress.FireItemFinished(Nothing, strSuccessTitle, Nothing, Nothing)
        oInteraction.Progress.Message = strSuccessTitle
        If oOptions IsNot Nothing AndAlso oOptions.SuccessSubMesage IsNot Nothing Then
          oInteraction.Progress.SubMessage = oOptions.SuccessSubMesage
        End If

      Catch ex As Exception
        Dim strErrorTitle As String = If(oInteraction.ErrorTitle, _T("interaction_failed", "Interaktion fehlgeschlagen"))
        oResult.Ok = False
        oInteraction.Progress.Message = strErrorTitle
        oInteraction.Progress.FireItemFinished(Nothing, strErrorTitle, ex, Nothing)
        ' Adds the message to the progress errors; when the failure came from errors already
        ' recorded, their combined message is added on top of them.
        oInteraction.Progress.AddError(ex.Message)
      End Try
      ' Always reached, because the Catch does not rethrow; Done receives True in both outcomes.
      oInteraction.Progress.Done(True)
      Return oResult
    End Function

  End Class

  ''' <summary>
  ''' Basis Class für Newsletter system
  ''' </summary>
  Partial Public MustInherit Class BaseNewsletter
    Inherits BaseScript
    Implements INewsletter

    ''' <summary>
    ''' Reads the settings registered under the key NewsletterSetting and stays Nothing until the
    ''' host has added them.
    ''' </summary>
    Public ReadOnly Property NewsletterSetting As clSettings.clWebSetting
      Get
        If [var].ContainsKey("NewsletterSetting") Then
          Return DirectCast([var]("NewsletterSetting"), clSettings.clWebSetting)
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' UpdateContact, DeleteContact and GetJsonFromContact each come as two overloads, mapped to
    ''' the matching interface members by signature.
    ''' </summary>
    Public MustOverride Sub UpdateContact(strId As String, oNewsletterContact As clNewsletterContact) Implements INewsletter.UpdateContact
    Public MustOverride ReadOnly Property NewsletterIDFieldID As String Implements INewsletter.NewsletterIDFieldID
    Public MustOverride ReadOnly Property ListMapping As Dictionary(Of String, Integer) Implements INewsletter.ListMapping
    Public MustOverride ReadOnly Property MonitoredFields As mdFieldmap.FieldMap.Entry() Implements INewsletter.MonitoredFields
    Public MustOverride ReadOnly Property ProviderType As String Implements INewsletter.ProviderType
    Public MustOverride ReadOnly Property DeleteAndAnoymiseAction As clNewsletterBase.enNewsletterDeleteAndAnonymiseAction Implements INewsletter.DeleteAndAnoymiseAction
    ''' <summary>
    ''' Maps contact members to JSON names for the one-argument GetJsonFromContact.
    ''' </summary>
    Public MustOverride ReadOnly Property JsonMapping As Dictionary(Of String, String)
    Public MustOverride Sub UpdateContact(oNewsletterContact As clNewsletterContact) Implements INewsletter.UpdateContact

    ''' <summary>
    ''' Uses the class's own JsonMapping without a converter and passes False for
    ''' bShouldSerializeId, whereas the wider overload defaults it to True.
    ''' </summary>
    Public Function GetJsonFromContact(oNewsletterContact As clNewsletterContact) As String Implements INewsletter.GetJsonFromContact
      Return GetJsonFromContactCustom(oNewsletterContact, JsonMapping, Nothing, False)
    End Function

    ''' <summary>
    ''' The single serialisation routine both GetJsonFromContact overloads funnel into; its
    ''' converter parameter is typed Object, so the JsonConverter from the interface overload is
    ''' passed through untyped.
    ''' </summary>
    Public MustOverride Function GetJsonFromContactCustom(oNewsletterContact As clNewsletterContact, Optional dictJsonMapping As Dictionary(Of String, String) = Nothing, Optional oObjectConvert As Object = Nothing, Optional bShouldSerializeId As Boolean = True) As String

    Public Function GetJsonFromContact(oNewsletterContact As clNewsletterContact, Optional dictJsonMapping As Dictionary(Of String, String) = Nothing, Optional oConverter As JsonConverter = Nothing, Optional bShouldSerializeId As Boolean = True) As String Implements INewsletter.GetJsonFromContact
      Return GetJsonFromContactCustom(oNewsletterContact, dictJsonMapping, oConverter, bShouldSerializeId)
    End Function

    Public MustOverride Function GetObjectFromJson(Of T)(strJson As String) As T Implements INewsletter.GetObjectFromJson

    Public MustOverride Sub UpdateSubscribtion(oContact As clNewsletterContact) Implements INewsletter.UpdateSubscribtion
    Public MustOverride Sub UpdateSubscribtions(colContacts As IEnumerable(Of clNewsletterContact)) Implements INewsletter.UpdateSubscribtions

    Public MustOverride Sub DeleteContact(strId As String) Implements INewsletter.DeleteContact
    Public MustOverride Sub DeleteContact(oNewsletterContact As clNewsletterContact) Implements INewsletter.DeleteContact
    Public MustOverride Function GetContact(strId As String) As clNewsletterContact Implements INewsletter.GetContact
    Public MustOverride Function GetContactByEmail(strEmailAddress As String) As clNewsletterContact Implements INewsletter.GetContactByEmail
    Public MustOverride Function CreateContact(oAddress As clAddress) As clNewsletterContact Implements INewsletter.CreateContact
    Public MustOverride Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) As IEnumerable(Of clNewsletterContact) Implements INewsletter.GetContacts
    Public MustOverride Function AddContact(oNewsletterContact As clNewsletterContact) As String Implements INewsletter.AddContact

    Public MustOverride Function GetDesubscribers(strListId As String, Optional dSince As Date = #1/1/1900#) As Dictionary(Of String, String) Implements INewsletter.GetDesubscribers

  End Class

  ''' <summary>
  ''' Base for scripts whose ExportData receives a web setting and a byte array and returns a
  ''' string.
  ''' </summary>
  Public MustInherit Class BaseOpenData
    Inherits BaseScript

    Public MustOverride Function ExportData(oSetting As clSettings.clWebSetting, arrBytes() As Byte) As String

  End Class

  ''' <summary>
  ''' Per-row hooks for export and import that do nothing by default, so a subclass overrides only
  ''' the direction it needs.
  ''' </summary>
  Public MustInherit Class BaseOpenDataManipulator
    Inherits basescript
    Public Overridable Sub EditExportRow(oRow As clRowData, oSettings As clOpenDataSettings)
    End Sub

    Public Overridable Sub EditImportRow(oRow As clRowData, oSettings As clOpenDataSettings)
    End Sub
  End Class

  ''' <summary>
  ''' Basis Class für CustomAPIClients
  ''' </summary>
  Public MustInherit Class BaseCustomAPIClient
    Inherits mimevel.apiclient.APIClient
    Implements IScript, IDisposable

    ''' <summary>
    ''' Builds the API client from the setting's hash map and name, then registers a new vb helper
    ''' over the data block. Field initializers run after the base constructor call and before this
    ''' body, so the object dictionary already exists when AddObject is called.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oSettings As clSettings.clWebSetting)
      MyBase.New(oSettings.GetSettingHashMap(), oSettings.Name)
      AddObject("vb", New clVBA(oDataBlock, "new BaseMimevelAPI"))
    End Sub

    ''' <summary>
    ''' Stores the given helper itself rather than building a new one, so the script and the caller
    ''' work on the same vb object.
    ''' </summary>
    Public Sub New(oVB As clVBA)
      MyBase.New()
      AddObject("vb", oVB)
    End Sub

    ''' <summary>
    ''' Leaves vb unset; DataBlock then yields Nothing, and XT and RunMethod need vb added first.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Same role as in BaseScript: the shared Run checks it before showing a script error dialog.
    ''' </summary>
    Public Property ShowErrors As Boolean = True Implements IScript.ShowErrors

    Public vb As clVBA = Nothing

    ''' <summary>
    ''' Holds registered objects as in BaseScript; this class derives from the API client instead of
    ''' BaseScript, so it carries its own copy of the script plumbing.
    ''' </summary>
    Protected [var] As New Dictionary(Of String, Object)

    Public ReadOnly Property DataBlock As clDataBlock
      Get
        Return vb?.GetDataBlock()
      End Get
    End Property

    Public Delegate Function FetchDataDelegate(strField As String) As Object
    Public FetchData As FetchDataDelegate

    Public Overridable Sub Reset() Implements IScript.Reset
      [var].Clear()
      vb = Nothing
    End Sub

    ''' <summary>
    ''' Same replace-then-store logic as BaseScript.AddObject, including the typed vb and fetchdata
    ''' fields.
    ''' </summary>
    Public Overridable Sub AddObject(name As String, val As Object) Implements IScript.AddObject
      [var].Remove(name)
      [var].Add(name, val)
      If name.EqualsCI("vb") Then vb = DirectCast(val, clVBA)
      If name.EqualsCI("fetchdata") Then FetchData = DirectCast(val, FetchDataDelegate)
    End Sub


#Region "Conversions"

    Public Shared Function Now() As Date
      Return System.DateTime.Now
    End Function
    Public Shared Function Today() As Date
      Return System.DateTime.Today
    End Function

    Public Shared Function IsNull(oIn As Object) As Boolean
      Return (oIn Is Nothing) OrElse (oIn Is System.DBNull.Value)

    End Function

#End Region

    ''' <summary>
    ''' Wertet einen eText-String aus
    ''' </summary>
    ''' <param name="strInput">einzusetzender Text</param>
    ''' <returns>strInput mit Platzhaltern</returns>
    Public Function XT(strInput As String, ParamArray args As Object()) As String
      ' Unlike BaseScript.XT, this reads the data block straight from vb, so vb must be registered
      ' before any text is evaluated.
      If (args Is Nothing OrElse args.Length = 0) Then
        Return ExecuteXText(vb.GetDataBlock(), strInput, FetchData)
      Else
        Return ExecuteXText(vb.GetDataBlock(), strInput, args)
      End If

    End Function

    ''' <summary>
    ''' Resolves through the shared BaseScript lookup by exact argument types, which returns Nothing
    ''' instead of throwing for null or ambiguous arguments.
    ''' </summary>
    Friend Function RunMethod(oDataBlock As clDataBlock, strFunctionName As String, ParamArray arrParameters As Object()) As Object
      Dim oMethod As MethodInfo = basescript.FindMethod(Me, strFunctionName, arrParameters)
      Return RunMethod(oDataBlock, oMethod, arrParameters)

    End Function
    ''' <summary>
    ''' Points vb at the given block and invokes the method; a Nothing method returns Nothing
    ''' without running anything.
    ''' </summary>
    Friend Function RunMethod(oDataBlock As clDataBlock, oMethod As MethodInfo, ParamArray arrParameters As Object()) As Object
      If oMethod Is Nothing Then Return Nothing
      vb.SetDataBlock(oDataBlock)
      Return oMethod.Invoke(Me, arrParameters)
    End Function

    ''' <summary>
    ''' Unlike BaseScript.FunctionExists, this lookup is case-sensitive and also finds public shared
    ''' methods; an overloaded name throws inside GetMethod and yields False.
    ''' </summary>
    Public Function FunctionExists(v As String) As Boolean Implements IScript.FunctionExists
      Try
        Return Me.GetType().GetMethod(v) IsNot Nothing
      Catch
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Same calculation as BaseScript.GetLineNumberFromException: the innermost frame's line minus
    ''' one, or -1.
    ''' </summary>
    Friend Shared Function GetLineNumberFromException(tie As TargetInvocationException) As Integer
      Dim LineNumber As Integer = -1
      Dim stack As New Diagnostics.StackTrace(tie.InnerException, True)
      If stack.FrameCount > 0 AndAlso stack.GetFrame(0).GetFileLineNumber() > 0 Then
        LineNumber = stack.GetFrame(0).GetFileLineNumber() - 1
      End If
      Return LineNumber
    End Function

    Private disposedValue As Boolean
    ''' <summary>
    ''' Empties the registered objects on the first disposing call; later calls find disposedValue
    ''' set and do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
        If disposing Then
          [var].Clear()
          [var] = Nothing
        End If
      End If
      Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Dispatches through BaseScript.Run, so this client gets the same resolver, type matching and
    ''' error handling as a script.
    ''' </summary>
    Public Function Run(functionName As String, ParamArray vParams() As Object) As Object Implements IScript.Run
      Return BaseScript.Run(Me, functionName, vParams)
    End Function
  End Class

  ''' <summary>
  ''' Die Basis-Class für Ergebnister-Berechnungs-Scripte
  ''' </summary>
  Public MustInherit Class BaseProvCalculation
    Inherits BaseScript

    ''' <summary>
    ''' Wird von der IMS gesetzt, gibt das Shaper-Object aus dem IMS System
    ''' </summary>
    Protected oShaper As clProvShaper = Nothing

    Protected oProvisionListe As clMyProvCollection = Nothing

    ''' <summary>
    ''' Wird von der IMS gesetzt, gibt das aktuell bearbeitete Vertragsobjekt an
    ''' </summary>
    Protected oVertrag As clContract = Nothing

    ''' <summary>
    ''' Wird von der IMS gesetzt, gibt alle Buchungen auf dem aktuell bearbeiteten Vertrag an
    ''' </summary>
    Protected oBuchungen As clMyCollection(Of clProvTransaction) = Nothing

    ''' <summary>
    ''' Wird von der IMS gesetzt, gibt das Ergebnister-Berechnungs-Stichtadum dem Vertrag an
    ''' </summary>
    Protected oStichtag As clVariant = Nothing

    ''' <summary>
    ''' Wird von der IMS gesetzt, gibt die berechnete Vertrag-Hierarchie zurück
    ''' </summary>
    ''' <remarks>Die Provisionen müssen von der oberster BE (Vaterloser) aus nach unten durch gezeit - ProvTreeCalculation</remarks>
    Protected oProvTree As clCarerTree = Nothing

    ''' <summary>
    ''' Wird durch die IMS aufgruf und startet die Berechnung des Provisions-Shapers
    ''' </summary>
    ''' <remarks>Es muss nur die Firmenprivate Klasse im Untervererbungs-Tool abgeleitet werden, aber keine Manuebrierung</remarks>
    Public MustOverride Sub PreCalculation()

    ''' <summary>
    ''' Wird durch die IMS aufgruf und sotm von Provision-Shaper autgerufen der Berechnung des Provisions-Shapers
    ''' </summary>
    ''' <remarks>Es muss nur die Firmenprivate Klasse im Untervererbungs-Tool abgeleitet werden, aber keine Manuebrierung</remarks>
    Public MustOverride Sub ProvCalculation()

    ''' <summary>
    ''' Maps host names to typed fields after the base has stored them. The Select compares names
    ''' exactly, so a name in different case reaches only the dictionary, unlike the bases that
    ''' lowercase first.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name
        Case "oShaper"
          oShaper = DirectCast(val, clProvShaper)

        Case "oProvisionListe"
          oProvisionListe = DirectCast(val, clMyProvCollection)

        Case "oVertrag"
          oVertrag = DirectCast(val, clContract)

        Case "oBuchungen"
          oBuchungen = DirectCast(val, clMyCollection(Of clProvTransaction))

        Case "oStichtag"
          oStichtag = DirectCast(val, clVariant)

        Case "oProvTree"
          oProvTree = DirectCast(val, clCarerTree)

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Clears the typed fields as well as the base dictionary and vb, so the contract and postings
    ''' of a previous run are not carried into the next.
    ''' </summary>
    Public Overrides Sub Reset()
      MyBase.Reset()
      oShaper = Nothing
      oProvisionListe = Nothing
      oVertrag = Nothing
      oBuchungen = Nothing
      oStichtag = Nothing
      oProvTree = Nothing

    End Sub

    ''' <summary>
    ''' Returns Date.MaxValue when a subclass supplies no shaper date of its own.
    ''' </summary>
    Public Overridable Function GetProvShaperDate() As Date
      Return Date.MaxValue
    End Function

    ''' <summary>
    ''' Throws with the concrete class name, so asking a script that lacks tree calculation for one
    ''' fails with a clear message.
    ''' </summary>
    Public Overridable Sub ProvTreeCalculation()
      Throw New NotImplementedException("ProvTreeCalculation fehlt in " & Me.GetType().Name)
    End Sub


  End Class

  ''' <summary>
  ''' Base for fund calculation scripts. Unlike the other bases, it takes its inputs as parameters
  ''' of RunFondsCalculation, RunPostFondsCalculation and RunFondsTaxCalculation. Each of these
  ''' calls Init to fill the protected fields, sets a trace name and runs the matching overridable
  ''' hook. Results travel back through the passed collections; AddValue, for example, appends to
  ''' oFondsWerte.
  ''' </summary>
  Public MustInherit Class BaseFondsCalculation
    Inherits BaseScript


    Protected oStichtag As clVariant = Nothing
    Protected oTransaction As clVariant = Nothing

    Protected oVertrag As clContract = Nothing
    Protected oBeteiligung As clHolding = Nothing

    Protected oFondsWerte As clMyCollection(Of clFondsValue) = Nothing
    Protected oFondsBuchungen As clMyCollection(Of clFondsTransaction) = Nothing
    Protected oSteuerBuchungen As clMyCollection(Of clFondsTransaction) = Nothing
    Protected oFondsKosten As clMyCollection(Of clFondsCosts) = Nothing
    Protected oAnteilsBuchungen As clMyCollection(Of clShareTransaction) = Nothing

    Protected oKonto As clVariant = Nothing
    Protected oGegenKonto As clVariant = Nothing
    Protected oText As clVariant = Nothing
    Protected oBuchungsdatum As clVariant = Nothing
    Protected oStartdatum As clVariant = Nothing
    Protected oEnddatum As clVariant = Nothing

    ''' <summary>
    ''' The current calculation item: its Modus selects the hook, and its dates, owner, transaction
    ''' and period feed AddValue.
    ''' </summary>
    Protected oParams As clFondsCalcItem

    ''' <summary>
    ''' Only vb is accepted and any other name throws, because the inputs arrive through Init's
    ''' parameters rather than through AddObject.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      If name.EqualsCI("vb") Then
        MyBase.AddObject(name, val)
      Else
        Throw New MimevelException("Auf neues Scriptsystem umgestellt")
      End If
    End Sub

    ''' <summary>
    ''' Clears every input field that Init sets, along with the base dictionary and vb.
    ''' </summary>
    Public Overrides Sub Reset()
      MyBase.Reset()
      oStichtag = Nothing
      oTransaction = Nothing
      oVertrag = Nothing
      oBeteiligung = Nothing
      oFondsWerte = Nothing
      oFondsBuchungen = Nothing
      oSteuerBuchungen = Nothing
      oFondsKosten = Nothing
      oAnteilsBuchungen = Nothing
      oKonto = Nothing
      oGegenKonto = Nothing
      oText = Nothing
      oStartdatum = Nothing
      oEnddatum = Nothing
      oBuchungsdatum = Nothing
      oParams = Nothing
    End Sub


    ''' <summary>
    ''' Creates vb when it is missing and points it at the given block. It then wraps the item's
    ''' dates, transaction ID and name in clVariant values and stores the collections by reference.
    ''' The reference date oStichtag is taken from the item's end date, so oStichtag and oEnddatum
    ''' start with the same value.
    ''' </summary>
    Private Sub Init(oDataBlock As clDataBlock, oDetails As clFondsCalcItem, oContract As clContract, oHolding As clHolding, oFondsValues As clMyCollection(Of clFondsValue), oFondsTransactions As clMyCollection(Of clFondsTransaction), oTaxTransactions As clMyCollection(Of clFondsTransaction), oShareTransactions As clMyCollection(Of clShareTransaction), oFondsCosts As clMyCollection(Of clFondsCosts))
      If vb Is Nothing Then
        vb = New clVBA(oDataBlock, "BaseFondsCalculation.Init")
      End If

      vb.SetDataBlock(oDataBlock)

      oStichtag = New clVariant(oDetails.Enddatum)

      oStartdatum = New clVariant(oDetails.Startdatum)
      oEnddatum = New clVariant(oDetails.Enddatum)
      oBuchungsdatum = New clVariant(oDetails.Buchungsdatum)
      oTransaction = New clVariant(oDetails.TransaktionsID)
      oText = New clVariant(oDetails.Name)

      oFondsWerte = oFondsValues
      oFondsBuchungen = oFondsTransactions
      oSteuerBuchungen = oTaxTransactions
      oAnteilsBuchungen = oShareTransactions
      oVertrag = oContract
      oBeteiligung = oHolding
      oFondsKosten = oFondsCosts

      oParams = oDetails

      oKonto = New clVariant(oKonto)
      oGegenKonto = New clVariant(oGegenKonto)

    End Sub

    ''' <summary>
    ''' Run the fonds calc based on actual fonds mode
    ''' </summary>
    Public Function RunFondsCalculation(oDataBlock As clDataBlock, oDetails As clFondsCalcItem, oContract As clContract, oHolding As clHolding, oFondsValues As clMyCollection(Of clFondsValue), oFondsTransactions As clMyCollection(Of clFondsTransaction), oTaxTransactions As clMyCollection(Of clFondsTransaction), oShareTransactions As clMyCollection(Of clShareTransaction), oFondsCosts As clMyCollection(Of clFondsCosts)) As Integer


      ' Init runs before the Try, so a failure during setup propagates to the caller instead of
      ' producing the return code 1.
      Me.Init(oDataBlock, oDetails, oContract, oHolding, oFondsValues, oFondsTransactions, oTaxTransactions, oShareTransactions, oFondsCosts)

      Try
        ' The trace name is set to FondsCalculation first; FondsCalculation then replaces it with
        ' the specific hook's name before dispatching.
        vb.SetTraceFunction(Me.GetType().Name, "FondsCalculation")
        FondsCalculation()
      Catch ex As MassActionProcessLaterException
        Throw
      Catch ex As Exception
        ' Any other exception is shown and turned into the return code 1; the 0 below means the
        ' hook finished.
        ShowError(ex, Nothing, True)
        Return 1
      End Try
      Return 0

    End Function

    ''' <summary>
    ''' Run the fonds calc based on actual fonds mode
    ''' </summary>
    Public Overridable Sub FondsCalculation()
      ' Dispatches on the item's mode to exactly one hook, setting the trace function name first
      ' so traces show which hook ran. A mode without a hook throws with the mode's name;
      ' enVerzinsung, for example, leads to FondsInterestCalculation.
      Select Case oParams.Modus
        Case mdFondsCalc.enGewinnMode.enFondsGebuehren
          vb.SetTraceFunction(Me.GetType().Name, "FondsCostCalculation")
          FondsCostCalculation()

        Case mdFondsCalc.enGewinnMode.enForderungen
          vb.SetTraceFunction(Me.GetType().Name, "FondsClaimCalculation")
          FondsClaimCalculation()

        Case mdFondsCalc.enGewinnMode.enEntnahme
          vb.SetTraceFunction(Me.GetType().Name, "FondsWithdrawalCalculation")
          FondsWithdrawalCalculation()

        Case mdFondsCalc.enGewinnMode.enVerzinsung
          vb.SetTraceFunction(Me.GetType().Name, "FondsInterestCalculation")
          FondsInterestCalculation()

        Case mdFondsCalc.enGewinnMode.enGewinnVerteilung
          vb.SetTraceFunction(Me.GetType().Name, "FondsReturnCalculation")
          FondsReturnCalculation()

        Case mdFondsCalc.enGewinnMode.enAnteilskauf
          vb.SetTraceFunction(Me.GetType().Name, "FondsShareCalculation")
          FondsShareCalculation()

        Case Else
          Throw New MimevelException("mdScripting:RunFondsCalculation für Modus " & oParams.Modus.ToString() & " ist keine Prozedur definiert!")
      End Select
    End Sub

    ''' <summary>
    ''' Call FondsInterestCalculation on enVerzinsung
    ''' </summary>
    Public Overridable Sub FondsInterestCalculation()
    End Sub

    ''' <summary>
    ''' Call FondsReturnCalculation on enGewinnVerteilung
    ''' </summary>
    Public Overridable Sub FondsReturnCalculation()
    End Sub

    ''' <summary>
    ''' Call FondsCostCalculation on enFondsGebuehren
    ''' </summary>
    Public Overridable Sub FondsCostCalculation()
    End Sub

    ''' <summary>
    ''' Call FondsClaimCalculation on enForderungen
    ''' </summary>
    Public Overridable Sub FondsClaimCalculation()
    End Sub

    ''' <summary>
    ''' Call FondsWithdrawalCalculation on enEntnahme
    ''' </summary>
    Public Overridable Sub FondsWithdrawalCalculation()
    End Sub

    ''' <summary>
    ''' Call FondsShareCalculation on enAnteilskauf
    ''' </summary>
    Public Overridable Sub FondsShareCalculation()
    End Sub

#Region "Post Fonds Calc"

    ''' <summary>
    ''' Wird von Massenaktion 'Fondsbewertung aufgerufen, nachdem alle Werte und Transaktionen erzeugt wurden.
    ''' </summary>
    Public Function RunPostFondsCalculation(oDataBlock As clDataBlock, oDetails As clFondsCalcItem, oContract As clContract, oHolding As clHolding, oFondsValues As clMyCollection(Of clFondsValue), oFondsTransactions As clMyCollection(Of clFondsTransaction), oTaxTransactions As clMyCollection(Of clFondsTransaction), oShareTransactions As clMyCollection(Of clShareTransaction), oFondsCosts As clMyCollection(Of clFondsCosts)) As Integer

      ' Same setup and return codes as RunFondsCalculation, except that every exception, including
      ' a process-later one, is shown and reported as 1.
      Me.Init(oDataBlock, oDetails, oContract, oHolding, oFondsValues, oFondsTransactions, oTaxTransactions, oShareTransactions, oFondsCosts)

      Try
        vb.SetTraceFunction(Me.GetType().Name, "PostFondsCalculation")
        PostFondsCalculation()
      Catch ex As Exception
        ShowError(ex, Nothing, True)
        Return 1
      End Try

      Return 0

    End Function
    ''' <summary>
    ''' Post Fonds Calculation based on all Trans and Sters. Method called
    ''' after all items are done at the end of Fondsbewertung.
    ''' </summary>
    Public Overridable Sub PostFondsCalculation()
    End Sub

#End Region
#Region "Fonds Tax Calc"

    ''' <summary>
    ''' Run the Tax calc
    ''' </summary>
    Public Function RunFondsTaxCalculation(oDataBlock As clDataBlock, oDetails As clFondsCalcItem, oContract As clContract, oHolding As clHolding, oFondsValues As clMyCollection(Of clFondsValue), oFondsTransactions As clMyCollection(Of clFondsTransaction), oTaxTransactions As clMyCollection(Of clFondsTransaction), oShareTransactions As clMyCollection(Of clShareTransaction), oFondsCosts As clMyCollection(Of clFondsCosts)) As Integer

      ' Same pattern for the tax hook: Init, trace name and hook, then 0 on success or 1 after the
      ' error has been shown.
      Me.Init(oDataBlock, oDetails, oContract, oHolding, oFondsValues, oFondsTransactions, oTaxTransactions, oShareTransactions, oFondsCosts)

      Try
        vb.SetTraceFunction(Me.GetType().Name, "FondsTaxCalculation")
        FondsTaxCalculation()
      Catch ex As Exception
        ShowError(ex, Nothing, True)
        Return 1
      End Try

      Return 0

    End Function

    ''' <summary>
    ''' Tax calculation based on all Trans and Sters.
    ''' </summary>
    Public Overridable Sub FondsTaxCalculation()
    End Sub

#End Region

    ''' <summary>
    ''' Appends a new value to oFondsWerte through add_Special and fills it from the current item.
    ''' Contract and holding numbers, owner, booking date, transaction and period come from the Init
    ''' state; the remaining fields come from the arguments. oBeteiligung and oParams must be set,
    ''' whereas a missing contract only leaves VertragsNr as Nothing.
    ''' </summary>
    Public Function AddValue(strWertArt As String, nValue As Decimal, strBuchungstext As String, nBewertung As Decimal, strWertArtZusatz As String, strAnlass As String, Optional strBemerkung As String = Nothing, Optional riAddress As clRowIdentifier = Nothing) As clFondsValue

      Dim oNewValue As clFondsValue = oFondsWerte.add_Special()

      oNewValue.VertragsNr = Me.oVertrag?.VertragsNr
      oNewValue.BeteiligungsNr = Me.oBeteiligung.BetNr
      oNewValue.Owner = oParams.Owner
      oNewValue.BuchungsDatum = Me.oParams.Buchungsdatum
      oNewValue.Transaction = oParams.TransaktionsID
      oNewValue.Periode = oParams.Run.Period

      oNewValue.BuchungsText = strBuchungstext
      oNewValue.BuchungsSumme = nValue
      oNewValue.Bewertung = nBewertung

      oNewValue.WertArt = strWertArt
      oNewValue.WertArtZusatz = strWertArtZusatz
      oNewValue.Anlass = strAnlass
      oNewValue.Bemerkung = strBemerkung
      oNewValue.Address = riAddress

      Return oNewValue
    End Function

  End Class

  ''' <summary>
  ''' Empty subclasses that fix the base type per calculation kind and add nothing over
  ''' BaseFondsCalculation.
  ''' </summary>
  Public MustInherit Class BaseFondsCostCalculation
    Inherits BaseFondsCalculation

  End Class

  Public MustInherit Class BaseFondsClaimCalculation
    Inherits BaseFondsCalculation

  End Class

  Public MustInherit Class BaseFondsWithdrawalCalculation
    Inherits BaseFondsCalculation

  End Class

  Public MustInherit Class BaseFondsShareCalculation
    Inherits BaseFondsCalculation

  End Class

  ''' <summary>
  ''' Calculation module that can also check a run and name a custom form; SpecialParams must be
  ''' assigned before any GetSpecialParam call.
  ''' </summary>
  Public MustInherit Class BaseFondsCalculationModule
    Inherits BaseFondsCalculation

    ''' <summary>
    ''' Free-form parameters read by the typed GetSpecialParam helpers.
    ''' </summary>
    Public SpecialParams As Dictionary(Of String, Object)

    Public MustOverride Function CheckRun(oDataBlock As clDataBlock, oParams As clFondsCalcItem) As List(Of String)

    Public MustOverride Function CustomFormName() As String

    ''' <summary>
    ''' A missing key leaves obj as Nothing, which is passed to MakeBool as it is; the Text and
    ''' Integer variants below follow the same rule.
    ''' </summary>
    Public Function GetSpecialParamBool(strName As String) As Boolean
      Dim obj As Object = Nothing
      SpecialParams.TryGetValue(strName, obj)
      Return MakeBool(obj)
    End Function

    Public Function GetSpecialParamText(strName As String) As String
      Dim obj As Object = Nothing
      SpecialParams.TryGetValue(strName, obj)
      Return MakeText(obj)
    End Function

    Public Function GetSpecialParamInteger(strName As String) As Integer
      Dim obj As Object = Nothing
      SpecialParams.TryGetValue(strName, obj)
      Return MakeInt(obj)
    End Function

  End Class


  ''' <summary>
  ''' Base for scripts whose FondsSollCalculation receives its inputs by name through AddObject.
  ''' </summary>
  Public MustInherit Class BaseFondsSollCalculation
    Inherits BaseScript


    Protected bTestMode As Boolean = False

    Protected oStichtag As clVariant = Nothing

    Protected oVertrag As clContract = Nothing

    Protected oSollBuchungen As clMyCollection(Of clSollTransaction) = Nothing

    Public MustOverride Sub FondsSollCalculation()

    ''' <summary>
    ''' Post Fonds Calculation based on all Soll. Method called
    ''' after all items are done at the end of FondsAuszahlung.
    ''' </summary>
    Public Overridable Sub PostFondsCalculation()
    End Sub


    ''' <summary>
    ''' Exact-case mapping. bTestMode passes through CBool, so a string such as "True" or a number
    ''' is converted, and an unconvertible value throws.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name
        Case "bTestMode"
          bTestMode = CBool(val)

        Case "oStichtag"
          oStichtag = DirectCast(val, clVariant)

        Case "oVertrag"
          oVertrag = DirectCast(val, clContract)

        Case "oSollBuchungen"
          oSollBuchungen = DirectCast(val, clMyCollection(Of clSollTransaction))

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Clears the date, the contract and the postings; bTestMode keeps its last value.
    ''' </summary>
    Public Overrides Sub Reset()
      MyBase.Reset()
      oStichtag = Nothing
      oVertrag = Nothing
      oSollBuchungen = Nothing
    End Sub

  End Class


#Region "SimpleEval"

  ''' <summary>
  ''' Smallest script base: a single Eval function whose result the host reads.
  ''' </summary>
  Public MustInherit Class BaseSimpleEval
    Inherits BaseScript

    Public MustOverride Function [Eval]() As Object

  End Class

#End Region
#Region "Promotion"

  ''' <summary>
  ''' Base for promotion scripts; AddObject copies the two named inputs into typed fields by exact
  ''' name, and Reset clears them.
  ''' </summary>
  Public MustInherit Class BasePromotionCalculation
    Inherits BaseScript


    Protected oBefoerderungen As clMyCollection(Of clPromotion) = Nothing

    Protected oMitarbeiter As clCarer = Nothing

    Public MustOverride Sub Promotion()


    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name
        Case "oBefoerderungen"
          oBefoerderungen = DirectCast(val, clMyCollection(Of clPromotion))

        Case "oMitarbeiter"
          oMitarbeiter = DirectCast(val, clCarer)

        Case Else
          ' ignore
      End Select
    End Sub

    Public Overrides Sub Reset()
      MyBase.Reset()
      oBefoerderungen = Nothing
      oMitarbeiter = Nothing
    End Sub

  End Class


#End Region

#Region "Provision Payout Calc"

  ''' <summary>
  ''' Payout cost script base; AddTrans lets the script post an extra transaction into the sums
  ''' object registered as oSummen.
  ''' </summary>
  Public MustInherit Class BaseProvCostCalculation
    Inherits BaseScript

    Protected oBetreuerBuchungen As clMyCollection(Of clCarerTransaction) = Nothing

    Protected oAccountingTransactions As clMyCollection(Of clAccountingTransaction) = Nothing

    Protected oStichtag As clVariant = Nothing

    Protected oBetreuer As clCarer = Nothing

    Protected oSummen As clCarerSum = Nothing

    Public MustOverride Sub ProvCostCalculation()

    ''' <summary>
    ''' Takes a template transaction from oSummen and fills in its type, currency, value, text and
    ''' VAT. It then saves the transaction, adds it to the sums and calls FixAuszahlungUebertrag
    ''' with Decimal.MaxValue. This order means the saved transaction is already part of the sums
    ''' when FixAuszahlungUebertrag runs. Both oSummen and vb must be registered.
    ''' </summary>
    Public Sub AddTrans(lType As Integer, strText As String, dValue As Decimal, strCurrency As String, dVAT As Decimal)
      Dim oTrans As clCarerSum.clTrans
      oTrans = oSummen.TransTemplate(Me.vb.GetDataBlock)

      oTrans.Type = lType
      oTrans.Currency = strCurrency
      oTrans.Value = dValue
      oTrans.TransText = strText
      oTrans.VAT = dVAT

      oSummen.SaveTrans(Me.vb.GetDataBlock, oTrans, TriState.True)
      oSummen.AddRemoveTrans(oTrans, False, -1)
      oSummen.FixAuszahlungUebertrag(Me.vb.GetDataBlock, Decimal.MaxValue)

    End Sub

    Public Overridable Sub ProvPayoutCalculation()

    End Sub

    ''' <summary>
    ''' Exact-case mapping of the five inputs into typed fields.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name
        Case "oBetreuerBuchungen"
          oBetreuerBuchungen = DirectCast(val, clMyCollection(Of clCarerTransaction))

        Case "oAccountingTransactions"
          oAccountingTransactions = DirectCast(val, clMyCollection(Of clAccountingTransaction))

        Case "oStichtag"
          oStichtag = DirectCast(val, clVariant)

        Case "oBetreuer"
          oBetreuer = DirectCast(val, clCarer)

        Case "oSummen"
          oSummen = DirectCast(val, clCarerSum)

        Case Else
          ' ignore
      End Select
    End Sub

    Public Overrides Sub Reset()
      MyBase.Reset()
      oBetreuerBuchungen = Nothing
      oAccountingTransactions = Nothing
      oStichtag = Nothing
      oBetreuer = Nothing
    End Sub

  End Class

#End Region
#Region "Fonds Import"

  ''' <summary>
  ''' Base for import scripts whose input fields are public, so both host and script read and write
  ''' them.
  ''' </summary>
  Public MustInherit Class BaseFondsImportCalculation
    Inherits BaseScript

    Public oSplitBuchungen As clMyCollection(Of clSplitTransaction) = Nothing

    Public oBuchungen As List(Of clRowIdentifier)

    Public oImportBuchung As clAccountTransaction = Nothing

    Public oVertrag As clContract = Nothing

    Public MustOverride Sub FondsImportCalculation()

    Public Overridable Sub FondsImportFindContract()
    End Sub

    ' wird aufgerufen wenn der user "Alle Contracts suchen" aufgerufen hat
    Public Overridable Sub FondsImportCalculation2()
    End Sub

    Public Overridable Sub FondsImportSave()
    End Sub

    ''' <summary>
    ''' Keeps the current contract when oRI equals its identifier. Otherwise it loads a new contract
    ''' only for identifiers whose TableID is "20", and clears it for any other or a missing
    ''' identifier. Two calls with the same identifier therefore load the contract once.
    ''' </summary>
    Friend Sub SetContract(DataBlock As clDataBlock, oRI As clRowIdentifier)
      If oRI Is Nothing OrElse oVertrag Is Nothing OrElse Not oRI = oVertrag.Identifier Then
        If oRI IsNot Nothing AndAlso oRI.TableID = "20" Then
          oVertrag = New clContract(DataBlock, oRI)
        Else
          oVertrag = Nothing
        End If
      End If
    End Sub

    ''' <summary>
    ''' Exact-case mapping of the four inputs.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name
        Case "oSplitBuchungen"
          oSplitBuchungen = DirectCast(val, clMyCollection(Of clSplitTransaction))

        Case "oBuchungen"
          oBuchungen = DirectCast(val, List(Of clRowIdentifier))

        Case "oImportBuchung"
          oImportBuchung = DirectCast(val, clAccountTransaction)

        Case "oVertrag"
          oVertrag = DirectCast(val, clContract)

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Clears the split postings, the import posting and the contract; oBuchungen keeps its list.
    ''' </summary>
    Public Overrides Sub Reset()
      MyBase.Reset()
      oSplitBuchungen = Nothing
      oImportBuchung = Nothing
      oVertrag = Nothing
    End Sub

  End Class

#End Region
#Region "Generic Import Customer Contract"

  ''' <summary>
  ''' Base for import scripts. AddObject receives flags and mappings case-insensitively, PreImport
  ''' sees the whole table, and ImportRow raises ImportOneRow for a single row.
  ''' </summary>
  Public MustInherit Class BaseImportCustomerContract
    Inherits BaseScript

    Public IsRealImport As Boolean = False

    Public ImportMode As enImportMode = enImportMode.enFullTable

    Public Enum enImportMode
      enLineByLine
      enFullTable
    End Enum

    Public Rights As Dictionary(Of TableMap.Entry, clImport.clImportRights)
    Public Columns As Dictionary(Of String, String)
    Public Product As String
    Public ContainsProductColumn As Boolean

    Public Event ImportOneRow(oRow As DataRow)

    Public MustOverride Sub PreImport(dataBlock As clDataBlock, oTable As DataTable)

    ''' <summary>
    ''' Lowercases the name first, so Rights, rights and RIGHTS all map to the same field.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name.ToLower()
        Case "isrealimport"
          IsRealImport = CBool(val)

        Case "rights"
          Rights = DirectCast(val, Dictionary(Of TableMap.Entry, clImport.clImportRights))

        Case "columns"
          Columns = DirectCast(val, Dictionary(Of String, String))

        Case "product"
          Product = CStr(val)

        Case "containsproductcolumn"
          ContainsProductColumn = CBool(val)

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Raises ImportOneRow synchronously; nothing happens when no handler is attached.
    ''' </summary>
    Public Sub ImportRow(oRow As DataRow)
      RaiseEvent ImportOneRow(oRow)
    End Sub

  End Class

#End Region


  ''' <summary>
  ''' Basisklase for Custom Forms, an FormMask may be added within all forms.
  ''' </summary>
  Public MustInherit Class BaseCustomForm
    Inherits BaseScript

    ''' <summary>
    ''' Form mask set through AddObject under the name me; every control accessor goes through it,
    ''' so it must be registered first.
    ''' </summary>
    Public Form As ucCustomForm

    ''' <summary>
    ''' Returns control from formmask using a unambiguous name to identify.
    ''' </summary>
    ''' <param name="strName">Name of control as seen in Form designer</param>
    ''' <returns>UserControl or System.Windows.Forms.Control. In latter case use Winforms Interfaces</returns>
    Public Function GetControl(strName As String) As Object
      Return Form.GetControl(strName)
    End Function


    Public Function TryGetControl(strName As String) As Object
      Return Form.TryGetControl(strName)
    End Function
    ''' <summary>
    ''' Teste ob ein Control oder ein Property eines Auswahlfeldes leer ist
    ''' </summary>
    ''' <returns>true wenn leer</returns>
    Public Default ReadOnly Property ControlEmpty(strName As String, Optional strPropertyName As String = "Data") As Boolean
      Get
        ' Default property, so script code can write Me("name") to test a control; it compares
        ' clStrUtil.Trim of the value with an empty string.
        Return clStrUtil.Trim(ControlData(strName, strPropertyName)) = ""
      End Get
    End Property

    ''' <summary>
    ''' Read any data property of an control from formmask.
    ''' </summary>
    Public Function ControlDataT(Of T)(strName As String, Optional strPropertyName As String = "Data") As T
      ' DirectCast needs the exact stored type or one of its base types; a Decimal stored as Data,
      ' for example, cannot be read as Integer.
      Return DirectCast(ControlData(strName, strPropertyName), T)
    End Function

    ''' <summary>
    ''' Central accessor behind all the typed Control properties. Called from a thread other than
    ''' the form's, the get or set is marshalled onto the UI thread through Form.Invoke, which
    ''' blocks until it is done. On the UI thread it runs directly.
    ''' </summary>
    Public Property ControlData(strName As String, Optional strPropertyName As String = "Data") As Object
      Get
        If Form.InvokeRequired Then
          Return Form.Invoke(New Func(Of Object)(Function() ControlDataGet(strName, strPropertyName)))
        Else
          Return ControlDataGet(strName, strPropertyName)
        End If
      End Get
      Set(value As Object)
        If Form.InvokeRequired Then
          ' The setter helper returns its value only so that it fits the Func delegate Invoke
          ' expects.
          Form.Invoke(New Func(Of Object)(Function() ControlDataSet(strName, strPropertyName, value)))
        Else
          ControlDataSet(strName, strPropertyName, value)
        End If
      End Set
    End Property


    ''' <summary>
    ''' Converts with MakeDate using Nothing as the fallback; the setter stores the Date unchanged.
    ''' </summary>
    Public Property ControlDate(strName As String, Optional strPropertyName As String = "Data") As Date
      Get
        Return MakeDate(ControlData(strName, strPropertyName), Nothing)
      End Get
      Set(value As Date)
        ControlData(strName, strPropertyName) = value
      End Set
    End Property

    ''' <summary>
    ''' Short alias of ControlDate; CtrT and CtrN below alias ControlText and ControlNumeric in the
    ''' same way.
    ''' </summary>
    Public Property CtrD(strName As String, Optional strPropertyName As String = "Data") As Date
      Get
        Return ControlDate(strName, strPropertyName)
      End Get
      Set(value As Date)
        ControlData(strName, strPropertyName) = value
      End Set
    End Property

    Public Property ControlText(strName As String, Optional strPropertyName As String = "Data") As String
      Get
        Return MakeText(ControlData(strName, strPropertyName))
      End Get
      Set(value As String)
        ControlData(strName, strPropertyName) = value
      End Set
    End Property


    Public Property CtrT(strName As String, Optional strPropertyName As String = "Data") As String
      Get
        Return ControlText(strName, strPropertyName)
      End Get
      Set(value As String)
        ControlText(strName, strPropertyName) = value
      End Set
    End Property

    Public Property ControlNumeric(strName As String, Optional strPropertyName As String = "Data") As Decimal
      Get
        Return MakeDecimal(ControlData(strName, strPropertyName), Nothing)
      End Get
      Set(value As Decimal)
        ControlData(strName, strPropertyName) = value
      End Set
    End Property

    Public Property CtrN(strName As String, Optional strPropertyName As String = "Data") As Decimal
      Get
        Return ControlNumeric(strName, strPropertyName)
      End Get
      Set(value As Decimal)
        ControlNumeric(strName, strPropertyName) = value
      End Set
    End Property

    ''' <summary>
    ''' The property name Data is read through the ICustomFormControl interface. Any other name is
    ''' read late-bound with CallByName, such as Enabled on a plain WinForms control. A control that
    ''' lacks the interface throws on the Data path.
    ''' </summary>
    Private Function ControlDataGet(strName As String, strPropertyName As String) As Object

      If strPropertyName = "Data" Then
        Return DirectCast(GetControl(strName), ICustomFormControl).Data
      Else
        Return CallByName(GetControl(strName), strPropertyName, CallType.Get)
      End If
    End Function

    ''' <summary>
    ''' Mirror of ControlDataGet for writing, with the same split between Data and late-bound
    ''' properties.
    ''' </summary>
    Private Function ControlDataSet(strName As String, strPropertyName As String, value As Object) As Object

      If strPropertyName = "Data" Then
        DirectCast(GetControl(strName), ICustomFormControl).Data = value
      Else
        CallByName(GetControl(strName), strPropertyName, CallType.Set, value)
      End If
      Return value
    End Function

    ''' <summary>
    ''' The name me, in any case, supplies the form mask.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name.ToLower()
        Case "me"
          Me.Form = DirectCast(val, ucCustomForm)

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Finds the hosting dialog either as the direct parent or as the parent form, sets its
    ''' DialogResult and closes it. A form mask that is not hosted in a frmCustomFormDialog is left
    ''' open.
    ''' </summary>
    Public Overridable Sub CloseDialog(oResult As DialogResult)
      Dim oForm As System.Windows.Forms.Form = Nothing
      If TypeOf Form.Parent Is frmCustomFormDialog Then
        oForm = DirectCast(Form.Parent, System.Windows.Forms.Form)
      ElseIf TypeOf Form.ParentForm Is frmCustomFormDialog Then
        oForm = Form.ParentForm
      End If
      If oForm IsNot Nothing Then
        oForm.DialogResult = oResult
        oForm.Close()
      End If

    End Sub

    ''' <summary>
    ''' Shows an information dialog owned by the form's parent form and returns the dialog's result
    ''' for the chosen option.
    ''' </summary>
    Public Function ShowInfo(strTitle As String, strMainMessage As String, Optional strSubMessage As String = Nothing, Optional strDetails As String = Nothing, Optional arrOptions As String() = Nothing) As Integer
      Return mdTools.ShowInfo(Form.ParentForm, strTitle, strMainMessage, strSubMessage, strDetails, arrOptions, TaskDialog.TaskDialogIcon.Information, False, -1, -1)

    End Function

    Public Function ShowInfo(strTitle As String, strMainMessage As String, strSubMessage As String, strDetails As String, strOption As String, ParamArray arrMoreOptions As String()) As Integer
      ' Builds the options array from the first option followed by the rest, so ("Yes", "No")
      ' becomes an array of two; the named argument selects the optional-parameter overload.
      Return ShowInfo(strTitle, strMainMessage, strSubMessage, strDetails, arrOptions:={strOption}.Concat(arrMoreOptions).ToArray)
    End Function

    Public Sub ShowHint(strHint As String, Optional strHintDetail As String = "")
      mdTools.ShowHint(Form.ParentForm, strHint, strHintDetail)
    End Sub

    ''' <summary>
    ''' Writes strValue only when the control's data is empty after trimming. Combo and search boxes
    ''' are then coloured HotTrack, so the default is shown in a different colour.
    ''' </summary>
    Public Sub SetDefault(strCtrlName As String, strValue As String)
      If mdToolsPrivate.Trim(MakeText(DirectCast(GetControl(strCtrlName), ICustomFormControl).Data)) = "" Then
        DirectCast(GetControl(strCtrlName), ICustomFormControl).Data = strValue
        Dim oCtrl As Object = GetControl(strCtrlName)
        If TypeOf oCtrl Is ucCustomFormComboBox Then
          DirectCast(oCtrl, ucCustomFormComboBox).ForeColor = SystemColors.HotTrack
        ElseIf TypeOf oCtrl Is ucSearchBox Then
          DirectCast(oCtrl, ucSearchBox).ForeColor = SystemColors.HotTrack
        End If
      End If
    End Sub

  End Class


#Region "Custom Propmpt Dialog"

  ''' <summary>
  ''' Passed to StapelBuchungAfterExportFile. Both flags start True, and BaseInternalCode's default
  ''' hook clears PreventShellExecute.
  ''' </summary>
  Public Class StapelBuchungAfterExportFileEventArgs
    Inherits EventArgs
    Public PreventShellExecute As Boolean = True
    Public TestMode As Boolean = True
  End Class

  ''' <summary>
  ''' Arguments for ProcessRemoteInvokedCommand; Result starts as Nothing for the hook to fill.
  ''' </summary>
  Public Class clRemoteCommandInvokedEventArgs
    Inherits EventArgs
    Public Args() As Object
    Public Result As Object = Nothing
  End Class

  ''' <summary>
  ''' Output stays writable for the hook, while Wunschversandart and RecipientAddress are read-only
  ''' after construction.
  ''' </summary>
  Public Class clGetWunschversandArgs
    Inherits EventArgs
    Public Output As String
    Public ReadOnly Wunschversandart As Integer
    Public ReadOnly RecipientAddress As clAddress
    Public Sub New(strOutput As String, oRecipientAddress As clAddress, nWunschversandart As Integer)
      Output = strOutput
      Wunschversandart = nWunschversandart
      RecipientAddress = oRecipientAddress
    End Sub
  End Class

  ''' <summary>
  ''' OpenArchiveDocument hooks may change ArchivePath or set Cancel, which starts False.
  ''' </summary>
  Public Class clOpenArchiveDocumentEventArgs
    Inherits EventArgs

    Public ArchivePath As String
    Public Cancel As Boolean = False

    Public Sub New(strArchivePath As String)
      Me.ArchivePath = strArchivePath
    End Sub
  End Class

  ''' <summary>
  ''' Before-variant with the same fields as the after arguments; its constructor forwards every
  ''' parameter unchanged.
  ''' </summary>
  Public Class clBeforeTransferOrFinalizeContractArgs
    Inherits clAfterTransferOrFinalizeContractArgs

    Public Sub New(oContract As clContract, oTransferType As clTransferType, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrTransferTargets() As Object, Optional strShareType As String = "", Optional bHREintrag As Boolean = False, Optional nPrice As Decimal = 0, Optional bNurOffeneOP As Boolean = False, Optional nCombinedTrans As Integer = Nothing, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing, Optional oProgress As clProgressCallback = Nothing)
      MyBase.New(oContract, oTransferType, strStatus, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, arrTransferTargets, strShareType, bHREintrag, nPrice, bNurOffeneOP, nCombinedTrans, oCase, colAdditionalData, oProgress)
    End Sub


  End Class


  ''' <summary>
  ''' Katalog representing fields in script to hint user whats going to happen on contract transfer
  ''' </summary>
  Public Class clAfterTransferOrFinalizeContractArgs
    Inherits EventArgs

    Public Property Contract As clContract

    Public Property UTs As New List(Of clUebertragung)

    Public Property TargetContracts As New List(Of clContract)
    Public Property TransferTargets As New List(Of clTransferTarget)

    Public Property TransferType As clTransferType
    Public Property Status As String

    Public Property UebergangVertrag As Date
    Public Property UebergangErgebnis As Date
    Public Property UebergangEntnahme As Date
    Public Property ShareType As String = ""

    Public Property HREintrag As Boolean = False

    Public Property Price As Decimal = 0

    Public Property NurOffeneOP As Boolean = False
    Public Property CombinedTrans As Integer = 0


    Public Property TransferCase As clCase = Nothing

    Public Property AdditionalData As Dictionary(Of String, Object)

    Public Property Progress As clProgressCallback = Nothing

    Public Sub New(oContract As clContract, oTransferType As clTransferType, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrTransferTargets() As Object, Optional strShareType As String = "", Optional bHREintrag As Boolean = False, Optional nPrice As Decimal = 0, Optional bNurOffeneOP As Boolean = False, Optional nCombinedTrans As Integer = Nothing, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing, Optional oProgress As clProgressCallback = Nothing)
      Me.Contract = oContract
      Me.TransferType = oTransferType
      ' Keeps only the elements that are clTransferTarget instances and ignores the rest; a
      ' Nothing or empty array leaves the list empty.
      If arrTransferTargets IsNot Nothing AndAlso arrTransferTargets.Length > 0 Then
        For Each ob In arrTransferTargets
          If TypeOf (ob) Is clTransferTarget Then
            Me.TransferTargets.Add(DirectCast(ob, clTransferTarget))
          End If
        Next
      End If

      Me.Status = strStatus
      Me.UebergangVertrag = dUebergangVertrag
      Me.UebergangErgebnis = dUebergangErgebnis
      Me.UebergangEntnahme = dUebergangEntnahme
      Me.ShareType = strShareType
      Me.HREintrag = bHREintrag
      Me.Price = nPrice
      Me.NurOffeneOP = bNurOffeneOP
      ' The optional nCombinedTrans defaults to Nothing, which is 0 for an Integer.
      Me.CombinedTrans = nCombinedTrans
      Me.TransferCase = oCase

      'deine erweiterungsmöglichkeit...
      If colAdditionalData Is Nothing Then
        ' A missing dictionary is replaced by a new empty one, so hooks can add entries without
        ' checking for Nothing.
        colAdditionalData = New Dictionary(Of String, Object)()
      End If
      Me.AdditionalData = colAdditionalData
      Me.Progress = oProgress
    End Sub

  End Class

  ''' <summary>
  ''' Arguments for BeforeRevokeTransferContract; as with the transfer arguments, AdditionalData
  ''' becomes an empty dictionary when none is passed.
  ''' </summary>
  Public Class clBeforeRevokeTransferContractArgs
    Public Property SourceContract As clContract
    Public Property TargetContracts As clContract()
    Public Property TransferCase As clCase = Nothing

    Public Property AdditionalData As Dictionary(Of String, Object)

    Public Property Progress As clProgressCallback = Nothing

    Public Sub New(oSourceContract As clContract, arrTargetContracts() As clContract, oCase As clCase, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing, Optional oProgress As clProgressCallback = Nothing)
      Me.SourceContract = oSourceContract
      Me.TargetContracts = arrTargetContracts
      Me.TransferCase = oCase


      If colAdditionalData Is Nothing Then
        colAdditionalData = New Dictionary(Of String, Object)()
      End If
      Me.AdditionalData = colAdditionalData
      Me.Progress = oProgress
    End Sub


  End Class

  ''' <summary>
  ''' Same pattern for AfterRevokeTransferContract, with the contracts passed as BlockingContracts.
  ''' </summary>
  Public Class clAfterRevokeTransferContractArgs
    Public Property SourceContract As clContract
    Public Property BlockingContracts As clContract()
    Public Property TransferCase As clCase = Nothing
    Public Property AdditionalData As Dictionary(Of String, Object)

    Public Property Progress As clProgressCallback = Nothing
    Public Sub New(oSourceContract As clContract, arrBlockingContracts() As clContract, oCase As clCase, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing, Optional oProgress As clProgressCallback = Nothing)
      Me.SourceContract = oSourceContract
      Me.BlockingContracts = arrBlockingContracts
      Me.TransferCase = oCase
      If colAdditionalData Is Nothing Then
        colAdditionalData = New Dictionary(Of String, Object)()
      End If
      Me.AdditionalData = colAdditionalData
      Me.Progress = oProgress
    End Sub

  End Class

  ''' <summary>
  ''' Passed to CreateCustomTransferHints; the hook adds texts to Hints, which starts empty.
  ''' </summary>
  Public Class clCustomTransferHintArgs

    Public Property SourceContract As clRowIdentifier
    Public Property TransferContract As Date?
    Public Property TransferDividend As Date?
    Public Property TransferWithDrawal As Date?
    Public Property TransferType As String
    Public Property Hints As New List(Of String)

    Public Sub New(riSourceVT As clRowIdentifier, dTransferContract As Date?, dTransferDividend As Date?, dTransferWithDrawal As Date?, strTransferType As String)
      SourceContract = riSourceVT
      TransferType = strTransferType
      TransferContract = dTransferContract
      TransferDividend = dTransferDividend
      TransferWithDrawal = dTransferWithDrawal
    End Sub
  End Class

  ''' <summary>
  ''' Passed by reference through the notification hooks. BeforeNotify's default sets CanNotify,
  ''' NotificationType starts at -1 and the message starts empty.
  ''' </summary>
  Public Class clNotificationEventArgs
    Inherits EventArgs

    Public Property NotificationRow As clRowData
    Public Property Type As clDataChangeEventMgr.enChangeEventMessageType
    Public Property Session As clDataChangeEventMgr.clSession
    Public Property CanNotify As Boolean
    Public Property NotificationType As Integer = -1
    Public Property NotificationMessage As String = ""

    Public Property DictUsers As New Dictionary(Of String, String)

    Public Property Targets As New List(Of clRowIdentifier)

    Public Property Published As Date?


    Public Sub New(oNotificationRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType, oSession As clDataChangeEventMgr.clSession)
      NotificationRow = oNotificationRow
      Me.Type = lType
      Me.Session = oSession
    End Sub

    ''' <summary>
    ''' Ignores a user who is already present, so the first table given for a user is kept.
    ''' </summary>
    Public Sub AddNotificationUser(strUser As String, strUserTable As String)
      If Not Me.DictUsers.ContainsKey(strUser) Then
        Me.DictUsers.Add(strUser, strUserTable)
      End If

    End Sub

  End Class


  ''' <summary>
  ''' Constructed with source, currencies and date; Rate is left at 0 for the GetExchangeRate hook
  ''' to fill.
  ''' </summary>
  Public Class clExchangeRateArgs
    Inherits EventArgs

    Public Property Currency As String
    Public Property TargetCurrency As String
    Public Property Source As String
    Public Property ValidDate As Date
    Public Property Rate As Double
    Public Sub New(strSource As String, strCurrency As String, strFWCurrency As String, dDate As Date)
      Me.Currency = strCurrency
      Me.TargetCurrency = strFWCurrency
      Me.Source = strSource
      Me.ValidDate = dDate
    End Sub

  End Class


  ''' <summary>
  ''' HasOptIn starts False, and the default HasNewsletterOptIn leaves it that way.
  ''' </summary>
  Public Class clNewsletterHasOptInArgs
    Inherits EventArgs

    Public Property DiffRow As clRowData
    Public Property NewRow As clRowData
    Public Property OldRow As clRowData
    Public Property Settings As clSettings.clWebSetting

    Public Property HasOptIn As Boolean = False

    Public Sub New(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, oSettings As clSettings.clWebSetting)
      DiffRow = oDiffRow
      NewRow = oRowNew
      OldRow = oRowOld
      Settings = oSettings
    End Sub
  End Class

  ''' <summary>
  ''' Result starts equal to the original value, so a hook that does nothing leaves the indexed
  ''' content unchanged.
  ''' </summary>
  Public Class clManipulateSearchIndexContent
    Public Index As clSearchIndex
    Public FieldID As String
    Public OriginalValue As Object
    Public Result As Object

    Public Sub New(oSearchIndex As clSearchIndex, strField As String, oOriginal As Object)
      Index = oSearchIndex
      FieldID = strField
      OriginalValue = oOriginal
      Result = oOriginal
    End Sub
  End Class

  ''' <summary>
  ''' Subject and Published are copied from the inbox item when the arguments are built, so a hook
  ''' can change them without touching the item; the item must not be Nothing. Item creation is
  ''' allowed by default.
  ''' </summary>
  Public Class clManipulateForeignInboxItemEventArgs
    Inherits EventArgs

    Public Property Agent As clRowIdentifier
    Public Property AllowItemCreation As Boolean = True
    Public Property InboxItem As clInboxItem
    Public Property Subject As String
    Public Property Published As Date?

    Public Sub New(riAgent As clRowIdentifier, oInboxItem As clInboxItem)
      Me.Agent = riAgent
      Me.InboxItem = oInboxItem
      Me.Subject = oInboxItem.Subject
      Me.Published = oInboxItem.Published
    End Sub
  End Class

  ''' <summary>
  ''' Carries the file name in, and the accounts, receipt date and number a hook derives from it
  ''' back out.
  ''' </summary>
  Public Class clGetLedgerAccountsFromBKAFileNameEventArgs
    Public Property FileName As String
    Public Property LedgerAccounts As New List(Of clRowIdentifier)
    Public Property ReceiptDate As Date?
    Public Property ReceiptNumber As String
    Public Sub New(strFileName As String)
      Me.FileName = strFileName
    End Sub

  End Class

  ''' <summary>
  ''' Input is set by the constructor, while OutPut and ErrorMessage start as Nothing; the register
  ''' number arguments below work the same way.
  ''' </summary>
  Public Class clParseRegisterCourtForTransparencyRegisterServiceArgs
    Public Property Input As String
    Public Property OutPut As String
    Public Property ErrorMessage As String
    Public Sub New(strInput As String)
      Me.Input = strInput
    End Sub
  End Class

  Public Class clParseRegisterNumberForTransparencyRegisterServiceArgs
    Public Property Input As String
    Public Property OutPut As String
    Public Property ErrorMessage As String
    Public Sub New(strInput As String)
      Me.Input = strInput
    End Sub
  End Class

  Public Class clManipulatePaymentDueDateArgs
    Public Property DueDate As Date?
  End Class

#End Region

  ''' <summary>
  ''' Base for event hooks the host calls at fixed points. Every hook has a default body, so a
  ''' subclass overrides only the ones it needs. Most defaults do nothing, while a few set a value,
  ''' delegate or throw, as noted on them.
  ''' </summary>
  Public MustInherit Class BaseInternalCode
    Inherits BaseScript

    ''' <summary>
    ''' Starts as the global change-event manager and is replaced when an object named me is added.
    ''' </summary>
    Public Manager As clDataChangeEventMgr = Global.eAgentur.DataChangeEventMgr

    Public Sub New()
    End Sub

    Public Overridable Sub Register()
    End Sub

    Public Overridable Sub BeforePreCalculation()
    End Sub

    Public Overridable Sub BeforeProvCalculation()
    End Sub

    Public Overridable Sub AfterProvCalculation()
    End Sub

    Public Overridable Sub CommandLineScript()
    End Sub
    Public Overridable Sub StapelBuchungAfterExportFile(strFile As String, e As StapelBuchungAfterExportFileEventArgs)
      ' Clears the flag, which starts True, so by default shell execution of the exported file is
      ' not prevented.
      e.PreventShellExecute = False
    End Sub

    Public Overridable Sub BeforeSync(CurrentTask As clSyncSystem.SyncTask)
    End Sub

    ''' <summary>
    ''' Pruefen ob RecordExists
    ''' </summary>
    Public Overridable Sub AfterSync(CurrentTask As clSyncSystem.SyncTask, Stats As clSyncSystem.clImportStats)
    End Sub

    ''' <summary>
    ''' Raised for each Barcode recognized within a Image
    ''' </summary>
    ''' <param name="oJjob">Job's properties</param>
    ''' <param name="BarcodeResults">DMS1BarcodeResults, DMS2BarcodeFRONT, DMS2BarcodeBACK - corresponds with enums DMS1Barcode..</param>
    Public Overridable Sub ScanmanagerBarcodeScanned(oJjob As clDMSTools.clScanQueue.clScanJob, BarcodeResults() As garveLin.DMS.clBarCodeReader.clBarCodeResult)
    End Sub
    ''' <summary>
    ''' same as [ScanmanagerBarcodeScanned] but executed once for each barcode result
    ''' </summary>
    ''' <param name="oJjob">Job's properties</param>
    Public Overridable Sub ScanmanagerBarcodeFound(oJjob As clDMSTools.clScanQueue.clScanJob, BarcodeResults As garveLin.DMS.clBarCodeReader.clBarCodeResult)
    End Sub

    Public Overridable Sub RecordSelected(oIdentifier As clRowIdentifier)
    End Sub

    Public Overridable Function StyleElement(oElement As Object) As Boolean
      Return False
    End Function

    Public Overridable Sub PdfGenerated(oPrintJob As clPrintJob, e As clMetaReport.PdfPostprocessEventArgs, resultFileName As String)

    End Sub
    ''' <summary>
    ''' Only PDF exports whose file name ends in lowercase .pdf are opened; EndsWith here is case-
    ''' and culture-sensitive, so a name ending in .PDF is skipped. The file is wrapped in a Pdf
    ''' object, passed to PdfGenerated and closed afterwards.
    ''' </summary>
    Public Overridable Sub ReportGenerated(oPrintJob As clPrintJob, lType As mdReport.enExportFormat, resultFileName As String)
      If lType = mdReport.enExportFormat.PDF AndAlso resultFileName.EndsWith(".pdf") Then
        Dim oPdf As New Pdf(resultFileName, AddressOf clArchiveStorage.OpenArchiveFileStreamForReading)

        Dim oPdfGeneratedEventArgs As New clPrintJob.PdfGeneratedEventArgs(oPdf)

        PdfGenerated(oPrintJob, oPdfGeneratedEventArgs, resultFileName)

        oPdf.Close()
      End If
    End Sub


    Public Overridable Sub GetWunschversandRoute(oPrintJob As clPrintJob, oArgs As clGetWunschversandArgs)
    End Sub

    ' Remote execution via KI-API from frontend Web.
    ' Used from "Apps/Web", search for "/backend/remote"
    Public Overridable Sub ProcessRemoteInvokedCommand(cmd As String, e As clRemoteCommandInvokedEventArgs)
    End Sub

    ''' <summary>
    ''' Fired from en.openDefault on clArchiveDocument
    ''' </summary>
    ''' <param name="oArchive">not used in code. 
    ''' use clArchive.GetDataBlock to access underlying datablock</param>
    ''' <param name="e">e.ArchivePath to be changed.</param>
    <ObsoleteAttribute("use OpenArchiveDocument(clFile... instead")>
    Public Overridable Sub OpenArchiveDocument(oArchive As clArchive, e As clOpenArchiveDocumentEventArgs)

    End Sub
    ''' <summary>
    ''' Fired from en.openDefault on clArchiveDocument
    ''' </summary>
    ''' <param name="oFile">Use oFile.GetDataBlock to access underlying datablock</param>
    ''' <param name="e">e.ArchivePath to be changed.</param>
    Public Overridable Sub OpenArchiveDocument(oFile As clFile, e As clOpenArchiveDocumentEventArgs)

    End Sub

    Public Overridable Sub OpenFile(oFile As clFile, clOpenArchiveDocumentEventArgs As clOpenArchiveDocumentEventArgs)

    End Sub

    ''' <summary>
    ''' after eAgenturNET is initialized
    ''' </summary>
    ''' <param name="oMainForm">mainform instace, CloseForm may be called. </param>
    ''' <param name="oArgs">EventArgs</param>
    Public Overridable Sub OnMainFormLoaded(oMainForm As IMainForm, oArgs As EventArgs)

    End Sub


    Public Overridable Sub BeforeTransferOrFinalizeContract(e As clBeforeTransferOrFinalizeContractArgs)

    End Sub

    Public Overridable Sub AfterTransferOrFinalizeContract(e As clAfterTransferOrFinalizeContractArgs)

    End Sub

    Public Overridable Sub BeforeRevokeTransferContract(e As clBeforeRevokeTransferContractArgs)

    End Sub

    Public Overridable Sub AfterRevokeTransferContract(e As clAfterRevokeTransferContractArgs)

    End Sub


    Public Overridable Sub CreateCustomTransferHints(e As clCustomTransferHintArgs)

    End Sub

    Public Overridable Sub BeforeNotify(ByRef oArgs As clNotificationEventArgs)

      ' The default allows notification; an override that does not call the base leaves CanNotify
      ' as it arrived.
      oArgs.CanNotify = True

    End Sub

    Public Overridable Sub BeforeNotifyUser(ByRef oArgs As clNotificationEventArgs)


    End Sub

    Public Overridable Sub AfterNotificationText(ByRef oArgs As clNotificationEventArgs)


    End Sub

    Public Overridable Sub NotifyTable(ByRef oArgs As clNotificationEventArgs)

    End Sub

    Public Overridable Sub GetExchangeRate(oExchangeRateResult As clExchangeRateArgs)
      ' No default rate source exists, so without an override every rate request throws and names
      ' the requested source.
      Throw New MimevelException("No Method implemented for ExchangeRateSource " & oExchangeRateResult.Source)
    End Sub

    Public Overridable Sub HasNewsletterOptIn(oArgs As clNewsletterHasOptInArgs)
    End Sub

    Public Overridable Sub ManipulateCompareDefinition(lstDefinitions As List(Of clDuplicate.CompareDefinition))
      ' The default fills the list with the standard compare definitions; an override can call the
      ' base first and then adjust the list.
      clDuplicate.GetCompareDefinitionen(lstDefinitions)
    End Sub

    Public Overridable Sub ManipulateSearchIndexContent(ByRef oArgs As clManipulateSearchIndexContent)
    End Sub

    Public Overridable Sub BeforeReportingValueRecalculation()
    End Sub

    Public Overridable Sub ManipulateForeignInboxElementCreation(oArgs As clManipulateForeignInboxItemEventArgs)

    End Sub

    Public Overridable Sub GetLedgerAccountsFromBKAFileName(oArgs As clGetLedgerAccountsFromBKAFileNameEventArgs)

    End Sub

    Public Overridable Sub ParseRegisterNumberForTransparencyRegisterService(oArgs As clParseRegisterNumberForTransparencyRegisterServiceArgs)

    End Sub
    Public Overridable Sub ParseRegisterCourtForTransparencyRegisterService(oArgs As clParseRegisterCourtForTransparencyRegisterServiceArgs)

    End Sub

    Public Overridable Sub ManipulatePaymentDueDate(oArgs As clManipulatePaymentDueDateArgs)

    End Sub


    Public Overridable Sub UpdateArchiveMetaData(oArgs As clDataChangeEvent_ArchiveMetaData.clArchiveMetaDataBaseData)

    End Sub


    ''' <summary>
    ''' Same name me as in BaseCustomForm, but here it supplies the change-event manager.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name.ToLower()
        Case "me"
          Me.Manager = DirectCast(val, clDataChangeEventMgr)

        Case Else
          ' ignore
      End Select
    End Sub


  End Class

  Partial Public MustInherit Class BaseReport
    Inherits BaseScript

    ''' <summary>
    ''' Standard Report _UserScript.vb, es gibt nur eine EndPrint(), darum: s. Job , in einer stapelung wie Sepa ist es etwas anders, 
    ''' </summary>
    Public Job As clPrintJob
    Public Rpt As clActiveReport

    ''' <summary>
    ''' Adding rpt also rebinds FetchData to the report's GetField, so XT placeholders resolve
    ''' against report fields; adding fetchdata afterwards replaces that binding again.
    ''' </summary>
    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name.ToLower()
        Case "rpt"
          Me.Rpt = DirectCast(val, clActiveReport)
          Me.FetchData = AddressOf Me.Rpt.GetField

        Case "job"
          Me.Job = DirectCast(val, clPrintJob)

        Case Else
          ' ignore
      End Select
    End Sub

    Public Overridable Sub ProcessData(oTable As DataTable)
    End Sub

    ''' <summary>
    ''' Reads through Rpt, so rpt must be registered first; GetControl below has the same
    ''' precondition.
    ''' </summary>
    Public Function GetField(strFieldName As String) As Object
      Return Me.Rpt.GetField(strFieldName)
    End Function

    Public Function GetControl(strSection As String, Optional strControlName As String = Nothing) As Object
      Return Me.Rpt.GetControl(strSection, strControlName)

    End Function

  End Class

  ''' <summary>
  ''' Base for process action scripts with the current and previous state and step and the condition
  ''' result, all set by exact name.
  ''' </summary>
  Public MustInherit Class BaseProcessAction
    Inherits BaseScript

    Public oProcessAction As clProcessAction = Nothing

    Public oProcessState As clProcessState = Nothing

    Public oProcessStep As clProcessStep = Nothing

    Public oProcessStateOld As clProcessState = Nothing

    Public oProcessStepOld As clProcessStep = Nothing

    Public oConditionResult As clVariant = Nothing

    Public Message As String


    Public MustOverride Sub ProcessAction()

    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name
        Case "oProcessAction"
          oProcessAction = DirectCast(val, clProcessAction)

        Case "oProcessStep"
          oProcessStep = DirectCast(val, clProcessStep)

        Case "oProcessState"
          oProcessState = DirectCast(val, clProcessState)

        Case "oProcessStepOld"
          oProcessStepOld = DirectCast(val, clProcessStep)

        Case "oProcessStateOld"
          oProcessStateOld = DirectCast(val, clProcessState)

        Case "oConditionResult"
          oConditionResult = DirectCast(val, clVariant)

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Clears the action, the current state and step and the condition result; the previous state
    ''' and step keep their values.
    ''' </summary>
    Public Overrides Sub Reset()
      MyBase.Reset()
      oProcessAction = Nothing
      oProcessState = Nothing
      oProcessStep = Nothing
      oConditionResult = Nothing

    End Sub


    ''' <summary>
    ''' Throws with the class name, so a script whose action condition gets checked must override
    ''' this.
    ''' </summary>
    Public Overridable Sub CheckActionCondition()
      Throw New NotImplementedException("CheckActionCondition fehlt in " & Me.GetType().Name)
    End Sub

  End Class


  ''' <summary>
  ''' Meta report script base whose lifecycle hooks are all empty by default; the public fields
  ''' carry the print jobs, subreport position and query result.
  ''' </summary>
  Public Class BaseMetaReport
    Inherits BaseScript

    Public MetaReportPrintJob As clPrintJob

    Public CurrentSubReportPrintJob As clPrintJob

    Public SubReportIndex As Integer

    Public SubReportID As String

    Public MetaReportQueryResult As DataTable

    Public Overridable Sub Report_Start(sender As Object, e As EventArgs)

    End Sub

    Public Overridable Sub Subreport_Start(sender As Object, e As EventArgs)

    End Sub

    Public Overridable Sub Subreport_NoData(sender As Object, e As EventArgs)

    End Sub

    Public Overridable Sub Subreport_Postprocess(sender As Object, e As clMetaReport.PdfPostprocessEventArgs)

    End Sub

    Public Overridable Sub Subreport_End(sender As Object, e As EventArgs)

    End Sub

    Public Overridable Sub Report_Postprocess(sender As Object, e As clMetaReport.PdfPostprocessEventArgs)

    End Sub

    Public Overridable Sub Report_Finished(sender As Object, e As EventArgs)

    End Sub

  End Class

  ''' <summary>
  ''' Report selection base: SelectReport and RunReport return Nothing unless overridden, and the
  ''' surrounding hooks do nothing.
  ''' </summary>
  Public Class BaseSelectReport
    Inherits BaseScript

    Public PrintJob As clPrintJob

    Public MetaReportQueryResult As DataTable

    Public QueryResult As DataTable

    Public Overridable Function SelectReport(sender As clSelectReportReport, e As EventArgs) As String

      Return Nothing

    End Function

    Public Overridable Sub BeforeRunReport(sender As clSelectReportReport, PrintJob As clPrintJob)

    End Sub


    Public Overridable Function RunReport(sender As clSelectReportReport, e As EventArgs) As IReport

      Return Nothing

    End Function


    Public Overridable Sub AfterRunReport(sender As clSelectReportReport, e As EventArgs)

    End Sub

    Public Overridable Sub AfterArchive(sender As clSelectReportReport, e As EventArgs)

    End Sub

  End Class


  Partial Public Class BasePdfReport
    Inherits BaseScript

    ''' <summary>
    ''' Print job and data table for PDF report scripts, whose two hooks are empty by default.
    ''' </summary>
    Public PrintJob As clPrintJob

    Public Data As DataTable

    Public Overridable Sub Report_Start(sender As clPDFReport, e As PdfReportEventArgs)

    End Sub

    Public Overridable Sub Report_Postprocess(clPDFReport As clPDFReport, oPdfFillEventArgs As PdfReportEventArgs)

    End Sub

  End Class


  Public Class BaseEmailReport
    Inherits BaseScript

    Public Overridable Sub BeforeFill(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Unlike BeforeFill this is not Overridable, so a derived script can only shadow it.
    ''' </summary>
    Public Sub AfterFill(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' FetchData takes precedence whenever it is set, and the row is then ignored. Otherwise the
    ''' named column of the row is read, and a missing row gives Nothing. A column name the row does
    ''' not have throws.
    ''' </summary>
    Public Overridable Function GetFieldValue(oRow As DataRow, name As String) As Object
      If FetchData IsNot Nothing Then
        Return FetchData(name)
      Else
        If oRow Is Nothing Then
          Return Nothing
        Else
          Return oRow(name)
        End If
      End If
    End Function


    Public Overridable Sub BeforeCreateEMail(sender As Object, e As BeforeEmailCreatedEventArgs)
    End Sub

    Public Class BeforeEmailCreatedEventArgs
      Dim mhtml As clMimeDocument

      Public Sub New(mail As clMimeDocument)
        mhtml = mail
      End Sub
    End Class

    Public Overridable Sub AfterEMailCreated(sender As Object, e As AfterEmailCreatedEventArgs)
    End Sub

    Public Class AfterEmailCreatedEventArgs
      Dim mail As AlternateView

      Public Sub New(mail As AlternateView)
        Me.mail = mail
      End Sub
    End Class

  End Class

  ''' <summary>
  ''' Campaign script base: Run passes each row identifier to ProcessAll, which loads the row and
  ''' asks Process for a result text that is reported to the progress.
  ''' </summary>
  Public Class BaseCampaignScript
    Inherits BaseScript

    ''' <summary>
    ''' Call ProcessAll
    ''' </summary>
    ''' <param name="CampaignID">aktiviertes Campaign</param>
    ''' <param name="IDs">alle Rows die Active sind und Processed nicht gesetzt</param>
    Friend Sub Run(CampaignID As clRowIdentifier, IDs As IEnumerable(Of clRowIdentifier), oProgress As clProgressCallback)

      ProcessAll(CampaignID, IDs, oProgress)
    End Sub


    ''' <summary>
    ''' Loads each row through DataBlock, calls the three-argument Process and reports the returned
    ''' text as that item's result; oProgress and vb must be set. The default Process ignores the
    ''' row and delegates to the two-argument form, which returns Nothing, so a subclass may
    ''' override either one.
    ''' </summary>
    Protected Overridable Sub ProcessAll(CampaignID As clRowIdentifier, IDs As IEnumerable(Of clRowIdentifier), oProgress As clProgressCallback)
      For Each oID As clRowIdentifier In IDs
        Dim oRow As clRowData = Me.DataBlock.GetRow(oID, False, False)
        Dim strResult As String = Process(CampaignID, oID, oRow)
        oProgress.FireItemFinished(oID, strResult, Nothing, Nothing)
      Next
    End Sub

    Protected Overridable Function Process(CampaignID As clRowIdentifier, oID As clRowIdentifier, rdRow As clRowData) As String
      Return Process(CampaignID, oID)
    End Function

    Protected Overridable Function Process(CampaignID As clRowIdentifier, oID As clRowIdentifier) As String
      Return Nothing
    End Function

  End Class

  Public MustInherit Class BaseMassActionPrePostScript
    Inherits BaseScript

    ''' <summary>
    ''' Assigned only from within the assembly through the Friend setter; scripts can only read it.
    ''' </summary>
    Private moCampaign As clCampaign

    Public Property Campaign As clCampaign
      Get
        Return moCampaign
      End Get
      Friend Set
        moCampaign = value
      End Set
    End Property

    ''' <summary>
    ''' oIDs beinhalten alle zu ausfuehrenden DatensatzIDs, danach wird BeforeItem von Item 1 von oIds aufgerufen.
    ''' dann werden für alle oIds ProcessItem/FinishItem aufgerufen. und zum Schluss (wie immer innerhalb des MA-Codes) COmmit/Rollback/Done
    ''' es empfiehlt sich dieses hier für Anrufaktionen als Stop-Signal zu verwenden
    ''' </summary>
    Public Overridable Sub BeforeRun(oIDs As IEnumerable(Of clRowIdentifier))

    End Sub

    ''' <summary>
    ''' für jeden Eintrag in der initialen oIDs von BeforeRun wird BeforeItem aufgerufen (vor ProcessItem) 
    ''' und danach nach ProcessItem dann FinishItem. Frist gegebenenfalls für TAPI-Telefonie eine Anruf-durchreiche-Aktion, 
    ''' kann man anschließend erst abmelden und dann auf den Rückruf warten und in Mode 2 der Anrufaktion wechseln um den TAPI Log zu finishen
    ''' siehe AnrufenAktion
    ''' </summary>
    Public Overridable Sub BeforeItem(oReportDataBlock As clDataBlock, oID As clRowIdentifier)

    End Sub


    Public Overridable Sub AfterItem(oReportDataBlock As clDataBlock, oID As clRowIdentifier)

    End Sub


    Public Overridable Sub AfterRun(oIDs As IEnumerable(Of clRowIdentifier))

    End Sub

    Public Overridable Sub BeforePrint(oDatablock As clDataBlock, oItem As clRowIdentifier, oPrintJob As clPrintJob, nIdxReport As Integer, infos As clPrintReportMassActionRunner.PrintReportRunnerData)

    End Sub

  End Class

  ''' <summary>
  ''' Base for scripts run from the tracer window; it marshals calls onto a UI context, watches a
  ''' cancellation token and writes traces.
  ''' </summary>
  Public MustInherit Class BaseTraceScript
    Inherits BaseScript

    Public Tracer As frmTracerQueryAnalyzer

    Private CodeEditor As ucTracerInteractiveCodeEditor

    ''' <summary>
    ''' Created together with the script object, so Send targets the thread that constructed the
    ''' script.
    ''' </summary>
    Public UIContext As New System.Windows.Forms.WindowsFormsSynchronizationContext
    ''' <summary>
    ''' Replaced by the host's token source when one is added under cancellationtoken; until then it
    ''' is a fresh source of its own.
    ''' </summary>
    Public CancellationToken As New System.Threading.CancellationTokenSource

    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)

      Select Case name.ToLower()
        Case "tracer"
          Me.Tracer = DirectCast(val, frmTracerQueryAnalyzer)

        Case "cancellationtoken"
          Me.CancellationToken = DirectCast(val, System.Threading.CancellationTokenSource)

        Case "codeeditor"
          Me.CodeEditor = DirectCast(val, ucTracerInteractiveCodeEditor)

        Case Else
          ' ignore
      End Select
    End Sub

    ''' <summary>
    ''' Reads the current token source, so it follows any replacement made through AddObject.
    ''' </summary>
    Public ReadOnly Property Canceled As Boolean
      Get
        Return CancellationToken.IsCancellationRequested
      End Get
    End Property

    ''' <summary>
    ''' Runs the function synchronously through Send on the UI context and returns its result
    ''' through the captured variable; the calling thread waits until the function has run.
    ''' </summary>
    Public Function Invoke(oFN As Func(Of Object)) As Object
      Dim oRetVal As Object = Nothing
      UIContext.Send(New System.Threading.SendOrPostCallback(Sub(a0)
                                                               oRetVal = oFN()
                                                             End Sub), vbNullString)
      Return oRetVal
    End Function

    ''' <summary>
    ''' Action variant of Invoke, which also blocks until the action is done.
    ''' </summary>
    Public Sub Invoke(oFN As Action)
      UIContext.Send(New System.Threading.SendOrPostCallback(Sub(a0)
                                                               oFN.Invoke()
                                                             End Sub), vbNullString)
    End Sub

    ''' <summary>
    ''' Clears the editor's output on the UI thread; codeeditor must have been added first.
    ''' </summary>
    Public Sub Cls()
      Invoke(Sub()
               Me.CodeEditor.ClearResultsOutputWindow()
             End Sub)
    End Sub

    ''' <summary>
    ''' The short Trace overloads fill in the class name as module. The one-argument form passes ""
    ''' as the last argument, the two-argument form Nothing.
    ''' </summary>
    Public Sub Trace(strText As String)
      ScriptTrace(Me.GetType().Name, Nothing, strText, "")
    End Sub

    Public Sub Trace(strFunction As String, strText As String)
      ScriptTrace(Me.GetType().Name, strFunction, strText, Nothing)
    End Sub

    Public Sub Trace(strModule As String, strFunction As String, strText As String, Optional strArg2 As String = Nothing)
      ScriptTrace(strModule, strFunction, strText, strArg2)
    End Sub

  End Class

  Public Class EvaluateReportCodeBaseScript
    Inherits BaseScript

    Public Property Job As clPrintJob
    Public Property AdditionalData As Dictionary(Of String, Object)

    Public Overrides Sub AddObject(name As String, val As Object)
      MyBase.AddObject(name, val)
      Select Case name.ToLower()
        ' Adding job also exposes the job's AdditionalData directly, so the job must not be
        ' Nothing.
        Case "job"
          Job = DirectCast(val, clPrintJob)
          AdditionalData = Job.AdditionalData

        Case Else
          ' ignore
      End Select

    End Sub

  End Class

  ''' <summary>
  ''' Contract the host uses to fill, reset, probe and call a script by name; BaseScript and
  ''' BaseCustomAPIClient implement it.
  ''' </summary>
  Public Interface IScript
    Property ShowErrors As Boolean
    Sub Reset()
    Sub AddObject(name As String, val As Object)
    Function FunctionExists(functionName As String) As Boolean
    Function Run(functionName As String, ParamArray vParams() As Object) As Object
  End Interface

End Module
