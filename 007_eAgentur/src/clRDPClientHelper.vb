' Runs script code on the Remote Desktop client machine and returns its result, and offers helpers
' that rely on it to open files, pick files and read the user identity on that client. A request
' is an object array carrying a request id, a command name, script source texts, a method name and
' arguments. SendCommand converts the non-serializable arguments through
' ArgumentsSerializerHelper, binary-serializes the array and writes it to a virtual channel.
' ReadAnswer then reads a length-prefixed reply and rethrows any exception it carries.
' IsRunningOnWTSServer gates the client-side features, and clRDPConnectionWatcher forwards Windows
' session-switch events as its own event.
Imports eAgentur.Syntax
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports mimevelRDPClientAddIn
Imports mimevelRDPClientAddIn.Win32

Public Class clRDPClientHelper
   ''' <summary>
   ''' Row name of the stored script that GetRDPScriptWithImports loads from the data block as the
   ''' main client script.
   ''' </summary>
   Private Const cstrScriptCodebase_RDPClient_ScriptName As String = "Codebase_RDPClient"
   ''' <summary>
   ''' Single watcher instance, created lazily by WatchRDPConnections and reused on later calls.
   ''' </summary>
   Private Shared gmRDPConnectionWatcher As clRDPConnectionWatcher
   ''' <summary>
   ''' Shared request counter; callers copy its current value into slot 0 of the request before
   ''' SendCommand increments it.
   ''' </summary>
   Private Shared requestID As Integer = 0

   ''' <summary>
   ''' Wraps failures to serialize, connect or write, so callers can catch one type for transport
   ''' errors.
   ''' </summary>
   Class RDPConnectionException
      Inherits ApplicationException
      Public Sub New(msg As String)
         MyBase.New(msg)
      End Sub
      Public Sub New(msg As String, innerException As Exception)
         MyBase.New(msg, innerException)
      End Sub
   End Class
   ''' <summary>
   ''' Loads the script row, lets ProcessImports collect the scripts it imports into the dictionary,
   ''' and returns the code text of each.
   ''' </summary>
   Shared Function GetRDPScriptWithImports(oDataBlock As clDataBlock) As String()
      Dim aImportedScripts As New Dictionary(Of String, clCodeItems.clCode)
      Dim localscript As New clCodeItems.clCode(oDataBlock.QueryRow(New clRowIdentifier(cstrScriptCodebase_RDPClient_ScriptName, xtbl.AT.Table), False))    'local script as code to run
      mdScriptEngine.clScript.ProcessImports(oDataBlock, localscript, aImportedScripts)
      ' The local script's text comes first, followed by the imported scripts in the dictionary's
      ' enumeration order.
      Return mdTools.Append(New IEnumerable(Of clCodeItems.clCode)() {New clCodeItems.clCode() {localscript}, aImportedScripts.Values}).Select(Function(c) c.GetCode(oDataBlock, False)).ToArray()
   End Function

   Shared Function ExecuteRDPScriptMethodOnClient(oDataBlock As clDataBlock, MethodName As String, ParamArray arguments As Object()) As Object
      Return ExecuteScriptTextOnClientV(GetRDPScriptWithImports(oDataBlock), MethodName, arguments)
   End Function

   ''' <summary>
   ''' Passes the given source texts straight on; the data block plays no part in the request.
   ''' </summary>
   Shared Function ExecuteScriptTextOnClient(oDataBlock As clDataBlock, ScriptTexts As String(), MethodName As String, ParamArray arguments As Object()) As Object
      Return ExecuteScriptTextOnClientV(ScriptTexts, MethodName, arguments)
   End Function

   ''' <summary>
   ''' Builds the EXECUTESCRIPT request layout: slot 0 request id, 1 command, 2 source texts, 3
   ''' method name, then the method arguments from slot 4 on.
   ''' </summary>
   Shared Function ExecuteScriptTextOnClientV(codeFiles As String(), MethodName As String, ParamArray arguments As Object()) As Object
      Const PARAMOFFSET As Integer = 4
      ' The upper bound is PARAMOFFSET + n - 1, so the array has 4 + n slots; with two arguments
      ' it has 6 and they land in slots 4 and 5.
      Dim SendArguments(PARAMOFFSET + arguments.Length - 1) As Object
      Array.Copy(arguments, 0, SendArguments, PARAMOFFSET, arguments.Length)
      SendArguments(0) = requestID
      SendArguments(1) = "EXECUTESCRIPT"
      SendArguments(2) = codeFiles
      SendArguments(3) = MethodName
      Return SendCommand(SendArguments)
   End Function

   Shared Sub TestClient()
      ' Sends an INIT command with a numeric value and a download address instead of a script
      ' call.
      SendCommand(New Object() {requestID, "INIT", 1.0, "https://downloads.vendor.example/download/rdpclientupdate#1.000.zip"})
   End Sub

   ''' <summary>
   ''' Completes a full round trip for one request: serialize, open the channel, write everything in
   ''' one call, read the reply, and close the channel whatever the outcome.
   ''' </summary>
   Public Shared Function SendCommand(arr As Object()) As Object
      requestID += 1
      'Binary serialize args
      Dim retVal As Object
      Dim sendArr As Byte()
      Dim arrstream As New IO.MemoryStream
      Dim ret As Boolean
      Try
         Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

         'below methodhandling arguments like in the meldedaten
         Dim objectsToSend As Object() = ArgumentsSerializerHelper.MakeArgumentsSerializeable(arr)

         bf.Serialize(arrstream, objectsToSend)

         arrstream.Flush()
         sendArr = arrstream.ToArray()
      Catch ex As Exception
         Throw New RDPConnectionException("clRDPClientHelper: Fehler beim serialisieren der Argumente", ex)
      End Try
      Dim channel As IntPtr = IntPtr.Zero
      Try
         'open channel
         channel = WtsApi.WTSVirtualChannelOpenEx(-1, "xpto01", 4)
         If channel = IntPtr.Zero Then
            Throw New mimevel.common.Exceptions.MimevelException("Opening of rdp channel failed with error " + Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())
         End If
      Catch ex As Exception
         Throw New RDPConnectionException("clRDPClientHelper: Fehler beim verbinden mit dem RDPClient", ex)
      End Try

      Try
         'do pending call
         Dim writtern As Integer = 0
         ' The whole payload must go out in a single write; a partial write counts as failure.
         ret = WtsApi.WTSVirtualChannelWrite(channel, sendArr, sendArr.Length, writtern)
         If (Not ret) OrElse writtern <> sendArr.Length Then
            ' Zero bytes written gets the user-facing German message telling the user to check the
            ' client add-on; any other shortfall reports the counts.
            If writtern = 0 Then
               Throw New RDPConnectionException("Die Verbindung zum RDPClient Addon konnte nicht hergestellt werden." + vbCrLf + "Bitte stellen Sie sicher, dass dieser korrekt auf ihrem Computer installiert ist")
            Else
               Throw New RDPConnectionException("Error WTSVirtualChannelWrite: ret=" & ret & " written = " & writtern.ToString & " of " & sendArr.Length.ToString())
            End If
         End If
         retVal = ReadAnswer(channel)
      Finally  'ensure leaving the session somehow
         ' Runs after a failed write or read too, so the channel is closed on every path once it
         ' was opened; the close result is not checked.
         ret = WtsApi.WTSVirtualChannelClose(channel)
         arrstream.Dispose()
      End Try
      Return retVal
   End Function

   ''' <summary>
   ''' The reply is a 4-byte length followed by that many bytes of a BinaryFormatter-serialized
   ''' object array holding the request id and the result.
   ''' </summary>
   Private Shared Function ReadAnswer(channelHandle As IntPtr) As Object
      Dim readBuf As Byte()

      readBuf = New Byte(3) {}
      ReadChannelWithErrorHandling(channelHandle, 5000, readBuf, 4)
      ' BitConverter uses machine byte order; on a little-endian machine the bytes 00 01 00 00
      ' give a length of 256.
      Dim length As Integer = BitConverter.ToInt32(readBuf, 0)
      readBuf = New Byte(length - 1) {}
      ReadChannelWithErrorHandling(channelHandle, 30000, readBuf, length)
      'deserialize
      Dim arr As Object() = DirectCast(New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(New IO.MemoryStream(readBuf, False)), Object())
      Dim reqId As Integer = DirectCast(arr(0), Integer)
      ' Slot 1 holds the client's result; an exception object there is thrown on this side, so a
      ' failure in the remote script surfaces from SendCommand.
      Dim result As Object = arr(1)
      If TypeOf (result) Is Exception Then
         Throw DirectCast(result, Exception)
      End If
      Return result
   End Function

#Disable Warning BC42105 ' Die Funktion hat nicht überall einen Wert zurückgegeben
#Disable Warning BC42106 ' Die lambda-Funktion hat nicht überall einen Wert zurückgegeben
   ''' <summary>
   ''' Fills buf in chunks of at most 1600 bytes. Each read must return exactly the requested count;
   ''' otherwise a message box is shown and the method returns with the rest of buf unfilled. For
   ''' 4000 bytes the reads request 1600, 1600 and 800.
   ''' </summary>
   Public Shared Sub ReadChannelWithErrorHandling(channelHandle As IntPtr, timeout As Integer, buf As Byte(), length As Integer)
#Enable Warning BC42106 ' Die lambda-Funktion hat nicht überall einen Wert zurückgegeben
#Enable Warning BC42105 ' Die Funktion hat nicht überall einen Wert zurückgegeben
      Dim bytesRead As Integer = 0
      Dim readBuf = New Byte(1599) {}
      Dim bufferStart As Integer = 0
      While length > 0
         Dim reqestLength As Integer = Math.Min(length, 1600)
         Dim ret As Boolean = WtsApi.WTSVirtualChannelRead(channelHandle, -1, readBuf, reqestLength, bytesRead)
         If Not ret OrElse reqestLength <> bytesRead Then
            MessageBox.Show(_TF("Error on receive! Somethings gone wrong! succeeded={0}, bytesRead={1} of {2}", ret, bytesRead, reqestLength), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
         End If
         Array.Copy(readBuf, 0, buf, bufferStart, bytesRead)
         bufferStart += bytesRead
         ' Subtracting the requested count is the same as subtracting bytesRead, because the check
         ' above requires them to be equal.
         length -= reqestLength
      End While
   End Sub

   ''' <summary>
   ''' Returns Nothing in a console session; in a remote session it returns the single shared
   ''' watcher, creating it on the first call.
   ''' </summary>
   Public Shared Function WatchRDPConnections() As clRDPConnectionWatcher
      If IsRunningOnWTSServer() Then
         If gmRDPConnectionWatcher Is Nothing Then
            gmRDPConnectionWatcher = New clRDPConnectionWatcher()
         End If
         Return gmRDPConnectionWatcher
      Else
         Return Nothing
      End If
   End Function

   ''' <summary>
   ''' Asks for the protocol type of the current session on the local server; a nonzero return means
   ''' the query succeeded and bufptr points to a 16-bit value.
   ''' </summary>
   Public Shared Function IsRunningOnWTSServer() As Boolean
      Dim bufptr As IntPtr = IntPtr.Zero
      Dim bytesReturned As Integer = 0
      If (WTSQuerySessionInformation(IntPtr.Zero, -1, WTS_INFO_CLASS.WTSClientProtocolType, bufptr, bytesReturned) <> 0) Then
         Dim connectiontype As Short = Runtime.InteropServices.Marshal.ReadInt16(bufptr)
         ' The buffer was allocated by the WTS API, so it is released through WTSFreeMemory before
         ' returning.
         WTSFreeMemory(bufptr)
         Return connectiontype > 0    '' windows proptocol type:  0 = server console, 1 = unknown?, 2 = RDP-Client
      End If
      ' A failed query counts as not remote.
      Return False
   End Function


   ''' <summary>
   ''' Opens a file or URL on the client. An existing local file is read into memory and sent along;
   ''' the client writes it to a temporary file named with a random name and the original extension,
   ''' e.g. report.pdf becomes &lt;random&gt;.pdf in the temp folder, then opens it through the
   ''' shell. A value starting with http is sent without content and opened on the client as given.
   ''' </summary>
   Public Shared Sub OpenFileOnRDPClient(DataBlock As clDataBlock, fileName As String)
      Dim fstream As IO.MemoryStream = Nothing
      ' The prefix check here is case-sensitive, while the client script compares in upper case.
      If Not fileName.StartsWith("http") AndAlso IO.File.Exists(fileName) Then
         fstream = New IO.MemoryStream()
         Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Global.mimevel.common.mdCommonTools.CopyStream(fs, fstream)
         End Using
      End If

      Dim remoteopenfilescript As String = "Module mdRemote_OpenFile" & vbCrLf &
         "	Public Class Codebase_OpenFileHelper" & vbCrLf &
         "	Inherits mimevelRDPClientAddIn.RemoteScriptBase" & vbCrLf &
         "	Public Sub RemoteOpenFile(origName As String, stm As System.IO.MemoryStream)" & vbCrLf &
         "		Dim tmpFileName As String = origName" & vbCrLf &
         "		If Not origName.ToUpper().StartsWith(""HTTP"")" & vbCrLf &
         "			tmpFileName =  System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName()) & System.IO.Path.GetExtension(origName)" & vbCrLf &
         "			System.IO.File.WriteAllBytes(tmpFileName, stm.ToArray())" & vbCrLf &
         "		End If" & vbCrLf &
         "		System.Diagnostics.Process.Start(New ProcessStartInfo With {" & vbCrLf &
         "						.FileName = tmpFileName, " & vbCrLf &
         "						.UseShellExecute = True" & vbCrLf &
         "		})" & vbCrLf &
         "      End Sub" & vbCrLf &
         "   End Class" & vbCrLf &
         "End Module " & vbCrLf
      ' fileName and fstream become argument slots 4 and 5 and match the origName and stm
      ' parameters of RemoteOpenFile.
      ExecuteScriptTextOnClientV(New String() {remoteopenfilescript}, "RemoteOpenFile", fileName, fstream)
   End Sub

   ''' <summary>
   ''' Decides by file type whether a file should be opened on the client. Example: ".PDF" with the
   ''' list "pdf,docx" becomes "pdf" and matches.
   ''' </summary>
   Public Shared Function ShouldOpenOnRDPClient(objectType As String) As Boolean

      If objectType.StartsWith("."c) Then objectType = objectType.Substring(1)
      ' The settings check runs before the session query, so no WTS call is made when the feature
      ' is off.
      If Not Settings.DBProps.OpenOnRDPClient.Value Then Return False
      If Not IsRunningOnWTSServer() Then Return False

      Dim OpenOnRDPTypes As String = (Settings.DBProps.RDPRedirectToClientTypes.Value).ToLower()
      objectType = objectType.ToLower()

      ' Entries are compared exactly after lower-casing, so spaces around the commas become part
      ' of an entry and stop it from matching.
      Return Array.Exists(OpenOnRDPTypes.Split(","c), Function(x) x = objectType)
   End Function


   ''' <summary>
   ''' Shows an open-file dialog on the client and returns the chosen file's bytes as a read-only
   ''' stream, with its client-side path in selectedFileName. suffixes is used as the dialog's
   ''' Filter string.
   ''' </summary>
   Public Shared Function ShowOpenFileDialogOnRDPClient(DataBlock As clDataBlock, suffixes As String, <System.Runtime.InteropServices.Out()> ByRef selectedFileName As String) As IO.MemoryStream
      ' The client script runs the dialog on a separate STA thread and waits for it, because the
      ' file dialog needs a single-threaded apartment. It returns {path, bytes} on OK and Nothing
      ' otherwise.
      Dim remoteopenfilescript As String = "Module mdRemote_OpenFileDialog" & vbCrLf &
         "	Public Class Codebase_OpenDialogFileHelper" & vbCrLf &
         "	Inherits mimevelRDPClientAddIn.RemoteScriptBase" & vbCrLf &
         "		Public Function RemoteShowOpenFileDialog(suffixes As String) As Object()" & vbCrLf &
         "			Dim hlp As New ShowDialogHelper()" & vbCrLf &
         "			hlp.dlg.CheckFileExists = True : hlp.dlg.Filter = suffixes : hlp.dlg.Multiselect = False" & vbCrLf &
         "			Dim thread As New System.Threading.Thread(AddressOf hlp.ShowDialogInSTAThread)" & vbCrLf &
         "			thread.SetApartmentState(System.Threading.ApartmentState.STA) : thread.Start() : thread.Join()" & vbCrLf &
         "			If hlp.dlgresult = System.Windows.Forms.DialogResult.OK Then Return new Object() { hlp.dlg.FileName, System.IO.File.ReadAllBytes(hlp.dlg.FileName)}" & vbCrLf &
         "			return Nothing" & vbCrLf &
         "      End Function" & vbCrLf &
         "   End Class" & vbCrLf &
         "   Class ShowDialogHelper" & vbCrLf &
         "		Public dlgResult As System.Windows.Forms.DialogResult" & vbCrLf &
         "		Public dlg As New System.Windows.Forms.OpenFileDialog()" & vbCrLf &
         "		Public Sub ShowDialogInSTAThread()" & vbCrLf &
         "			dlgResult = dlg.ShowDialog()" & vbCrLf &
         "		End Sub" & vbCrLf &
         "   End Class" & vbCrLf &
         "End Module " & vbCrLf
      Dim result As Object() = DirectCast(ExecuteScriptTextOnClientV(New String() {remoteopenfilescript}, "RemoteShowOpenFileDialog", suffixes), Object())
      ' Nothing means the user cancelled; both outputs are then Nothing.
      If result Is Nothing Then
         selectedFileName = Nothing
         Return Nothing
      End If
      selectedFileName = DirectCast(result(0), String)
      Return New IO.MemoryStream(DirectCast(result(1), Byte()), False)
   End Function

   ''' <summary>
   ''' Returns the client's USERDOMAIN and USERNAME environment variables, in that order.
   ''' </summary>
   Public Shared Function GetCurrentUserInfo() As String()
      Dim remoteopenfilescript As String = "Module mdRemote_GetUserInfo" & vbCrLf &
         "	Public Class Codebase_CurrentUserInfo" & vbCrLf &
         "	   Inherits mimevelRDPClientAddIn.RemoteScriptBase" & vbCrLf &
         "		Public Function GetCurrentUserInfo() As String()" & vbCrLf &
         "			return new String(){ System.Environment.GetEnvironmentVariable(""USERDOMAIN""), System.Environment.GetEnvironmentVariable(""USERNAME"") }" & vbCrLf &
         "    End Function" & vbCrLf &
         "   End Class" & vbCrLf &
         "End Module " & vbCrLf
      Return DirectCast(ExecuteScriptTextOnClientV(New String() {remoteopenfilescript}, "GetCurrentUserInfo"), String())
   End Function

#Region "helpers to prepare arguments for remoting"

   ''' <summary>
   ''' Turns request arguments into values BinaryFormatter can write: serializable values pass
   ''' through, known non-serializable types are converted, and anything else goes to an optional
   ''' external helper.
   ''' </summary>
   Public Class ArgumentsSerializerHelper
      ''' <summary>
      ''' Assembly searched for a SerializationHelper type as the last resort for unknown types;
      ''' while it is Nothing, that last resort always fails.
      ''' </summary>
      Dim serializeObjectHelper As Reflection.Assembly = Nothing
      ''' <summary>
      ''' goes throug arguments of mimevelRDPClient.SendCommand and replaces serialization "unsafe" (non serializable) objects, to other ones
      ''' </summary>
      ''' <param name="arr"></param>
      ''' <returns></returns>
      Public Shared Function MakeArgumentsSerializeable(arr As Object()) As Object()
         ' Output keeps the length and order of the input, so the slot layout built by
         ' ExecuteScriptTextOnClientV survives.
         Dim serializeObjects(arr.Length - 1) As Object
         Dim i As Integer = 0
         Dim makeSerializebale As New ArgumentsSerializerHelper()
         For Each t As Object In arr
            serializeObjects(i) = makeSerializebale.MakeSerializeable(t)
            i += 1
         Next
         Return serializeObjects
      End Function

      ''' <summary>
      ''' Nothing and types marked serializable come back unchanged. Address collections, addresses,
      ''' file streams and enums become plain values. Mail messages, lists, alternate views,
      ''' attachments and linked resources become a container holding the original type name and
      ''' named values, converted recursively.
      ''' </summary>
      Public Function MakeSerializeable(obj As Object) As Object
         If obj Is Nothing Then Return obj

         Dim ObjType As Type = obj.GetType()
         If ObjType.IsSerializable Then Return obj
         Dim serialized As New mimevelRDPClientAddIn.SerializedObjectContainer()

         '' ATTENTION: Serializing a Dictionary<string, object()> fails.  use Dictionary<String,Object>
         serialized.serializedValues = New Dictionary(Of String, Object)
         serialized.SerializedObjectTypeName = ObjType.AssemblyQualifiedName

         ' mail specifics...
         If TypeOf obj Is System.Net.Mail.MailMessage Then
            Dim oMsg As System.Net.Mail.MailMessage = CType(obj, System.Net.Mail.MailMessage)

            ' Each part is passed through MakeSerializeable again, so nested collections, streams
            ' and addresses get the conversion that fits them.
            serialized.serializedValues.Add("To", MakeSerializeable(oMsg.To))
            serialized.serializedValues.Add("Cc", MakeSerializeable(oMsg.CC))
            serialized.serializedValues.Add("Bcc", MakeSerializeable(oMsg.Bcc))
            serialized.serializedValues.Add("ReplyTo", MakeSerializeable(oMsg.ReplyToList))
            serialized.serializedValues.Add("Subject", MakeSerializeable(oMsg.Subject))
            serialized.serializedValues.Add("AlternateViews", MakeSerializeable(oMsg.AlternateViews))
            serialized.serializedValues.Add("Attachments", MakeSerializeable(oMsg.Attachments))
         ElseIf TypeOf obj Is System.Collections.IList Then
            Dim newlist As New List(Of Object)
            For Each objItm As Object In CType(obj, System.Collections.IList)
               newlist.Add(MakeSerializeable(objItm))
            Next
            serialized.serializedValues.Add("IList.Add()", newlist)
         ElseIf TypeOf obj Is System.Net.Mail.AlternateView Then
            Dim avOrig As System.Net.Mail.AlternateView = CType(obj, System.Net.Mail.AlternateView)

            ' Content type is packed as media|name|charset; an empty name gives e.g.
            ' "text/html||utf-8".
            serialized.serializedValues.Add("ContentType", avOrig.ContentType.MediaType & "|" & avOrig.ContentType.Name & "|" & avOrig.ContentType.CharSet)
            serialized.serializedValues.Add("ContentStream", MakeSerializeable(avOrig.ContentStream))
            serialized.serializedValues.Add("LinkedResources", MakeSerializeable(avOrig.LinkedResources))
            serialized.serializedValues.Add("TransferEncoding", MakeSerializeable(avOrig.TransferEncoding))
            serialized.serializedValues.Add("BaseUri", MakeSerializeable(avOrig.BaseUri))

         ElseIf TypeOf obj Is System.Net.Mail.Attachment Then
            Dim attachment As System.Net.Mail.Attachment = CType(obj, System.Net.Mail.Attachment)

            ' Attachments carry only media|name, without a charset part.
            serialized.serializedValues.Add("ContentType", attachment.ContentType.MediaType & "|" & attachment.ContentType.Name)
            serialized.serializedValues.Add("ContentStream", MakeSerializeable(attachment.ContentStream))
            serialized.serializedValues.Add("Name", MakeSerializeable(attachment.Name))
            serialized.serializedValues.Add("TransferEncoding", MakeSerializeable(attachment.TransferEncoding))
         ElseIf TypeOf obj Is System.Net.Mail.MailAddressCollection Then
            Dim lstMailCol As New List(Of String)
            For Each itm As System.Net.Mail.MailAddress In CType(obj, System.Net.Mail.MailAddressCollection)
               lstMailCol.Add(itm.Address)
            Next
            Return lstMailCol
         ElseIf TypeOf obj Is System.Net.Mail.MailAddress Then
            Return (CType(obj, System.Net.Mail.MailAddress)).Address
         ElseIf TypeOf obj Is System.Net.Mail.LinkedResource Then
            Dim lrOrig As System.Net.Mail.LinkedResource = CType(obj, System.Net.Mail.LinkedResource)
            serialized.serializedValues.Add("ContentId", lrOrig.ContentId)
            ' Stream and encoding are stored as they are, without going through MakeSerializeable.
            serialized.serializedValues.Add("ContentStream", lrOrig.ContentStream)
            serialized.serializedValues.Add("ContentType", lrOrig.ContentType.MediaType & "|" & lrOrig.ContentType.Name)
            serialized.serializedValues.Add("TransferEncoding", lrOrig.TransferEncoding)
         ElseIf TypeOf obj Is System.IO.FileStream Then
            Dim oMemoryStream As New System.IO.MemoryStream
            Dim oFileStream As IO.FileStream = DirectCast(obj, System.IO.FileStream)
            ' Rewinds and copies the whole file into memory. Dim buffer(4096) holds 4097 bytes,
            ' and the loop stops at the first short read: a 10000-byte file reads 4097, 4097 and
            ' 1806 bytes.
            oFileStream.Position = 0
            Dim buffer(4096) As Byte
            Dim numBytesRead As Integer = 0
            Do
               numBytesRead = oFileStream.Read(buffer, 0, buffer.Length)  ' Read a block
               oMemoryStream.Write(buffer, 0, numBytesRead) ' Write the block to the outStream
            Loop While numBytesRead = buffer.Length   ' If the size block is read all, read another
            oMemoryStream.Position = 0
            Return oMemoryStream
         ElseIf TypeOf obj Is System.Enum Then
            Return CInt(obj)
         Else
            ' Calls the public static MakeSerializeable of a SerializationHelper type from the
            ' helper assembly. Any failure, including a missing assembly or type, is rethrown with
            ' the name of the type that could not be converted.
            Try
               If serializeObjectHelper IsNot Nothing Then
                  Dim type As Type = serializeObjectHelper.GetType("SerializationHelper")
                  If type IsNot Nothing Then
                     Return type.InvokeMember("MakeSerializeable", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, Nothing, New Object() {obj})
                  Else
                     Throw New mimevel.common.Exceptions.MimevelException("No MakeSerializeable function found inCodebase_RDPClient")
                  End If
               Else
                  Throw New mimevel.common.Exceptions.MimevelException("No SerializationHelper helper class found inCodebase_RDPClient")
               End If
            Catch ex As Exception
               Throw New mimevel.common.Exceptions.MimevelException("Type " & ObjType.FullName & " is not serializable and no workaround is known (" & ex.Message & ")")
            End Try
         End If

         ' Reached only by the branches that fill the container; the others return earlier.
         Return serialized
      End Function

   End Class
#End Region

#Region "event watching functionality"

   ''' <summary>
   ''' The values are passed to the native API by ordinal, so the order must stay as declared;
   ''' WTSClientProtocolType is 16.
   ''' </summary>
   Private Enum WTS_INFO_CLASS
      WTSInitialProgram
      WTSApplicationName
      WTSWorkingDirectory
      WTSOEMId
      WTSSessionId
      WTSUserName
      WTSWinStationName
      WTSDomainName
      WTSConnectState
      WTSClientBuildNumber
      WTSClientName
      WTSClientDirectory
      WTSClientProductId
      WTSClientHardwareId
      WTSClientAddress
      WTSClientDisplay
      WTSClientProtocolType
      WTSIdleTime
      WTSLogonTime
      WTSIncomingBytes
      WTSOutgoingBytes
      WTSIncomingFrames
      WTSOutgoingFrames
      WTSClientInfo
      WTSSessionInfo
   End Enum

   ''' <summary>
   ''' Returns nonzero on success and hands back a buffer that the caller must free with
   ''' WTSFreeMemory.
   ''' </summary>
   <DllImport("wtsapi32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
   Private Shared Function WTSQuerySessionInformation(
     hServer As IntPtr,
     SessionId As Integer,
     InfoClass As WTS_INFO_CLASS,
     ByRef ppBuffer As IntPtr,
     ByRef pCount As Integer) As Integer
   End Function

   <DllImport("wtsapi32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
   Private Shared Sub WTSFreeMemory(pMemory As IntPtr)
   End Sub

   ''' <summary>
   ''' Hidden form that relays Windows session-switch events, such as lock, unlock, logon or remote
   ''' connect, to subscribers of RdpSessionEvent.
   ''' </summary>
   Public Class clRDPConnectionWatcher
      Inherits Form

      Public Event RdpSessionEvent(sender As Object, eventId As Integer, eventName As String)

      Public Sub New()
         Text = "mimevel RDP Session Watcher"
         [Visible] = False
         ' CreateControl creates the window handle without showing the form. The handler then
         ' forwards each SessionSwitch reason as its number and name; RemoteDisconnect, for
         ' example, arrives as 4 and "RemoteDisconnect".
         CreateControl()

         '' *** register remote sessionswitch events regardless of console or rdp
         AddHandler Microsoft.Win32.SystemEvents.SessionSwitch, Sub(sender As Object, e As Microsoft.Win32.SessionSwitchEventArgs) OnEvent(e.Reason, e.Reason.ToString())
      End Sub

      Private Sub OnEvent(nEventId As Integer, eventName As String)
         RaiseEvent RdpSessionEvent(Me, nEventId, eventName)
      End Sub
   End Class
#End Region

End Class
