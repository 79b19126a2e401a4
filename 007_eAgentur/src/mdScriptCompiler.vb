' Compiles script code items into DLL files on disk and caches the loaded assemblies, keyed by an
' output path that contains a hash of all item code. GetAssembly first checks the in-memory
' dictionary, then reuses an existing DLL larger than 512 bytes, and compiles only when neither
' applies. Items whose language differs from the first item are split off, compiled by a nested
' GetAssembly call, and referenced by the main assembly. GetCompilerParameters builds the options
' and references, using AddAllAssemblies for the host's dependencies and "Reference" comment lines
' in the script text. Compile errors are mapped back to script names and lines and thrown together
' as one script exception.
Imports System.CodeDom.Compiler
Imports mimevel.common.Exceptions
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports mimevel.NetCore.Compatibility.CodeDom

Public Module mdScriptCompiler
    ''' <summary>
    ''' Maps an output DLL path to its loaded assembly. GetAssembly reads and writes it only while
    ''' holding Monitor on this same object.
    ''' </summary>
    Public Assemblies As New Dictionary(Of String, Assembly)

    ''' <summary>
    ''' Root folder for compiled DLLs. It is resolved on the first GetAssembly call and is Nothing
    ''' until then, so ScriptBasePath gives a wrong path if it is read earlier.
    ''' </summary>
    Private gmCompiledDllBasePath As String = Nothing
    ''' <summary>
    ''' Public entry point, which starts the nesting depth at 0.
    ''' </summary>
    Public Function GetAssembly(Source() As clCodeItems.clCode, strCreator As String) As Assembly
        Return GetAssembly(Source, strCreator, 0)
    End Function

    Private ReadOnly Property ScriptBasePath As String
        Get
            ' Gives each software name and version its own folder below the root, so DLLs built by
            ' another version sit elsewhere.
            Return gmCompiledDllBasePath & Path.DirectorySeparatorChar & mdGlobals.SoftwareName & Path.DirectorySeparatorChar & mdAutoUpdate.GetMyVersion(False)
        End Get
    End Property

    Private mbPrecompiledDefaultCustomFormsAvailableChecked As Boolean = False
    Private moPrecompiledDefaultCustomForms As Assembly = Nothing
    Private moPrecompiledDefaultCustomFormsHashes As New Dictionary(Of String, String)

    Private Function GetAssembly(Source() As clCodeItems.clCode, strCreator As String, nDepth As Integer) As Assembly
        ' An empty array returns Nothing without touching the cache or the lock.
        If Source.Length = 0 Then
            Return Nothing
        End If
        nDepth += 1
        ' Each nested call for a split-off language group adds one, so at most 25 levels are
        ' compiled before this throws.
        If nDepth > 25 Then
            Throw New MimevelException("Get Assembly 25 round")
        End If
        ' The compiler and the temp-file extension both follow the first item's language.
        Dim nLanguage As mdScriptEngine.enLanguage = Source(0).Language()
        If gmCompiledDllBasePath Is Nothing Then
            ' %LOCALAPPDATA% is replaced explicitly before the other environment variables are
            ' expanded, and the result is then passed through FixPath.
            gmCompiledDllBasePath = mdTools.FixPath(clStrUtil.ReplaceEnvVariables(mdGlobals.Settings.DBProps.ScriptCompilerTempDllPath.Value.Replace("%LOCALAPPDATA%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))))
        End If
        Using mdTracer.TraceTimed("mdScriptCompiler.GetAssembly", String.Join(",", From c In Source Select c.Name), "")
            If Not mdTools.DirExist(ScriptBasePath) Then
                Directory.CreateDirectory(ScriptBasePath)
            End If
            ' A failure to create the temp folder is only logged, and compilation still goes
            ' ahead.
            Try
                Dim strTempPath As String = Path.GetTempPath()
                If Not Directory.Exists(strTempPath) Then
                    Directory.CreateDirectory(strTempPath)
                End If
            Catch ex As Exception
                Call LogException("mdScriptCompiler", ex)
            End Try
            ' The hash covers the code of every item, so any edit gives a new file name and forces
            ' a fresh compile. X8 pads it to eight hex digits, for example 255 becomes 000000FF.
            Dim nHash = clCryptoAPI.CreateMD5Hash((From s In Source Select s.Code))
            ' The file name also carries the UID setting and the version, so identical code under
            ' another UID or version does not reuse this DLL.
            Dim strFileName As String = ScriptBasePath & Path.DirectorySeparatorChar & String.Format("com.mimevel.script.{0}_{1}_{2:X8}.dll", _
                                        mdGlobals.Settings.DBProps.UID.Value, _
                                        mdAutoUpdate.GetMyVersion(False),
                                        nHash)
            Try
                ' The lock is held through lookup, compile and insert, so two threads asking for
                ' the same code cannot compile the same file at once. The nested call for
                ' split-off items re-enters safely because Monitor is reentrant on the same
                ' thread.
                Monitor.Enter(Assemblies)
                If Assemblies.ContainsKey(strFileName) Then
                    Return Assemblies(strFileName)
                End If
                If mdTools.FileExist(strFileName) Then
                    ' A file of 512 bytes or less is not loaded and is compiled over.
                    If New FileInfo(strFileName).Length > 512L Then
                        ' LoadFrom keeps the file in use by the process, and the result is cached
                        ' so the file is loaded only once per path.
                        Using mdTracer.TraceTimed("mdScriptCompiler.GetAssembly", "load local assembly", "") : Dim oNewAssembly As Assembly = Assembly.LoadFrom(strFileName)
                            Assemblies.Add(strFileName, oNewAssembly)
                            Return oNewAssembly
                        End Using
                    End If
                End If
                ' These hold, in order, the language of the group kept here, assemblies built
                ' first by nested calls, and the items split off from this compile.
                Dim oSourceInNamespaces As mdScriptEngine.enLanguage = mdScriptEngine.enLanguage.Unknown, nPreReferences As New List(Of Assembly), oSourceInNamespaces1 As New List(Of clCodeItems.clCode)
                For Each oCode In Source
                    If oSourceInNamespaces <> mdScriptEngine.enLanguage.Unknown Then
                        ' The language comes from CodeType: "C#" means C#, and anything else
                        ' counts as VB. The first item fixes the group language, and later items
                        ' that differ are set aside.
                        If oSourceInNamespaces <> If(oCode.CodeType = "C#", mdScriptEngine.enLanguage.CSharp, mdScriptEngine.enLanguage.VBNet) Then
                            'Ungleich! Und nun? Dann geht es nicht zu sammen
                            Call oSourceInNamespaces1.Add(oCode)
                            ' A split-off item brings its Imports along, so they are compiled with
                            ' it in the nested assembly.
                            Call oSourceInNamespaces1.AddRange(oCode.Imports)
                            Continue For
                        End If
                    End If
                    oSourceInNamespaces = If(oCode.CodeType = "C#", mdScriptEngine.enLanguage.CSharp, mdScriptEngine.enLanguage.VBNet)
                Next
                If oSourceInNamespaces1.Count > 0 Then
                    ' For example, items [VB A, C# B, VB C] compile A and C here. B and its
                    ' imports go into a nested assembly first, and that assembly's location is
                    ' then added as a reference.
                    Call nPreReferences.Add(GetAssembly(oSourceInNamespaces1.ToArray, strCreator, nDepth))
                End If
                Dim oRefs As New List(Of String)
                ' Only the kept items are passed, so only their text is scanned for Reference
                ' lines. oRefs collects the references it resolves.
                Dim nOptions As CompilerParameters = GetCompilerParameters(strFileName,
                                                                            (From s In Source.Except(oSourceInNamespaces1)
                                                                             Select s.Code).ToArray(),
                                                                            oRefs,
                                                                            oSourceInNamespaces)

                For Each oPreAssembly In nPreReferences
                    Call nOptions.ReferencedAssemblies.Add(oPreAssembly.Location)
                Next
                Dim compilerResults As CompilerResults
                ' In debugging mode the sources are written to real files, so compiler errors and
                ' the debugger can point to readable source files.
                If AllowScriptDebugging Then
                    'Writes ScriptFiles for debugging
                    Using mdTracer.TraceTimed("mdScriptCompiler.GetAssembly", "compile Files", "")
                        Dim arrTempFiles As New List(Of String)
                        For Each oCode In Source.Except(oSourceInNamespaces1)

                            ' The default name is the DLL base name plus "-" and the count of
                            ' files already written, for example ..._000000FF-0 before the
                            ' extension.
                            Dim strTempFilename = Path.GetDirectoryName(strFileName) & Path.DirectorySeparatorChar & Path.GetFileNameWithoutExtension(strFileName) & "-" & arrTempFiles.Count
                            ' In debug mode the item name is used instead. For ExecuteLine_Script
                            ' a hash of the code is appended, so different lines do not overwrite
                            ' one file.
                            If mdTools.DebugMode(True) Then
                                strTempFilename = ScriptBasePath & Path.DirectorySeparatorChar & oCode.Name & "-" & arrTempFiles.Count
                                If oCode.Name = "ExecuteLine_Script" Then
                                    strTempFilename &= clCryptoAPI.CreateHash(oCode.Code)
                                End If
                            End If
                            strTempFilename &= GetFileExtension(nLanguage)
                            Call Global.mimevel.common.mdCommonTools.WriteBinaryFile(strTempFilename, oCode.Code)
                            Call arrTempFiles.Add(strTempFilename)

                        Next
                        compilerResults = GetCompiler(nLanguage).CompileAssemblyFromFile(nOptions, arrTempFiles.ToArray)
                    End Using
                Else
                    Using mdTracer.TraceTimed("mdScriptCompiler.GetAssembly", "compile Source", "")
                        ' When the provider supports batch units, each item goes in as UTF-8 bytes
                        ' with its own name. Otherwise only the plain source strings are passed,
                        ' and errors then refer to compiler temp files.
                        Dim oCodeCompiler = TryCast(GetCompiler(nLanguage), ICodeUnitCompilerCompiler)
                        If oCodeCompiler IsNot Nothing Then
                            compilerResults = oCodeCompiler.FromFileBatch(nOptions, (From s In Source.Except(oSourceInNamespaces1)
                                          Select New CompileUnit With {.FileContents = Text.Encoding.UTF8.GetBytes(s.Code), .FileEncoding = Text.Encoding.UTF8, .FileName = s.Name}).ToArray)
                        Else
                            compilerResults = GetCompiler(nLanguage).CompileAssemblyFromSource(nOptions, (From s In Source.Except(oSourceInNamespaces1)
                                      Select s.Code).ToArray())
                        End If
                    End Using
                End If
                ' The .references file is written beside the DLL before errors are checked, so it
                ' exists even when compilation fails.
                If oRefs.Count > 0 Then
                    File.WriteAllLines(Path.GetDirectoryName(strFileName) & Path.DirectorySeparatorChar & Path.GetFileNameWithoutExtension(strFileName) & ".references", oRefs.ToArray())
                End If
                ' Every compiler error is collected first, and then one exception carrying all of
                ' them is thrown.
                If compilerResults.Errors.Count > 0 Then
                    Dim arrErrors(compilerResults.Errors.Count - 1) As mdScriptEngine.clErrorInformation, nIndex As Integer = 0
                    For Each oScriptError As CompilerError In compilerResults.Errors
                        Dim nErrorInfo0 As String = "", nErrorInfo1 As String = ""
                        Try
                            If Not oScriptError.FileName.Contains(" : ") AndAlso System.IO.File.Exists(oScriptError.FileName) Then
                                Dim arrFile = System.IO.File.ReadAllText(oScriptError.FileName).Split(ControlChars.Lf)
                                If oScriptError.Line > 0 AndAlso oScriptError.Line < arrFile.Length Then
                                    nErrorInfo1 = arrFile(oScriptError.Line - 1)
                                End If
                                nErrorInfo0 = Path.GetFileNameWithoutExtension(oScriptError.FileName)
                            Else
                                ' Compiler temp files are named BasePath + "." + index +
                                ' extension. For example, "...\abc.2.vb" parses to 2 and selects
                                ' Source(2).
                                If oScriptError.FileName.StartsWith(compilerResults.TempFiles.BasePath & ".") Then 'Any access to normal locations cause an exception
                                    Dim nIndexSource As Integer = mdTypes.MakeInt(oScriptError.FileName.Substring(compilerResults.TempFiles.BasePath.Length + 1).Split("."c)(0))
                                    If mdTools.Between(nIndexSource, 0, Source.Length - 1) Then
                                        ' The error now shows the item name, or the class name
                                        ' when the item name is empty.
                                        oScriptError.FileName = mdTools.Coalesce(Source(nIndexSource).Name, Source(nIndexSource).ClassName)
                                        Dim arrFile = Source(nIndexSource).Code.Split(ControlChars.Lf)
                                        If oScriptError.Line > 0 AndAlso oScriptError.Line < arrFile.Length Then
                                            nErrorInfo1 = arrFile(oScriptError.Line - 1)
                                            ' The text is read using the original line number, and
                                            ' the reported line is then shifted down by one.
                                            oScriptError.Line -= 1
                                        End If
                                    End If
                                End If
                                nErrorInfo0 = oScriptError.FileName
                            End If
                        Catch oException As Exception
                            ' Any failure while adding this detail is ignored, so the error is
                            ' still reported with the compiler's own data.
                            Call mdLogger.SilentlyIgnoreException(oException)
                        End Try

                        Dim oNewError = New mdScriptEngine.clErrorInformation(oScriptError.ErrorText & vbCrLf & "ErrorNumber:" & oScriptError.ErrorNumber, oScriptError.Line, oScriptError.Column, 0, nErrorInfo0, nErrorInfo1)
                        arrErrors(nIndex) = oNewError
                        nIndex += 1
                    Next
                    Throw New mdScriptEngine.clScriptException(arrErrors, strCreator)
                End If
                ' The lock is still held here, so no other thread can add the same key in between.
                Call Assemblies.Add(strFileName, compilerResults.CompiledAssembly)
                Return Assemblies(strFileName)
            Catch oException As Exception
                Throw
            Finally
                Monitor.Exit(Assemblies)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The copy only runs when the target DLL does not exist yet. It also copies up to 21 debug
    ''' sources named base-0.vb through base-20.vb and the PDB, and any failure is only logged.
    ''' </summary>
    Private Sub CopyCompiledAssembly(strSourceAssemblyName As String, strTargetAssembliesPath As String)
        If Not File.Exists(strTargetAssembliesPath) Then
            Try
                Dim strTargetPath As String = Path.GetDirectoryName(strTargetAssembliesPath)
                If Not mdTools.DirExist(strTargetPath) Then
                    Directory.CreateDirectory(strTargetPath)
                End If
                File.Copy(strSourceAssemblyName, strTargetAssembliesPath, True)
                For nIndex = 0 To 20
                    Dim strLocalName = String.Format("{0}\{1}-{2}.vb", Path.GetDirectoryName(strSourceAssemblyName), Path.GetFileNameWithoutExtension(strSourceAssemblyName), nIndex)
                    Dim strTargetName = String.Format("{0}\{1}-{2}.vb", Path.GetDirectoryName(strTargetAssembliesPath), Path.GetFileNameWithoutExtension(strSourceAssemblyName), nIndex)
                    If File.Exists(strLocalName) Then
                        File.Copy(strLocalName, strTargetName, True)
                    End If
                Next
                Dim strLocalPdbName = Path.ChangeExtension(strSourceAssemblyName, "pdb")
                If File.Exists(strLocalPdbName) Then
                    File.Copy(strLocalPdbName, Path.ChangeExtension(strTargetAssembliesPath, "pdb"), True)
                End If
            Catch oException As Exception
                Call LogException("GetAssembly (copy)", oException)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Static locals create one provider per language on the first call and reuse it afterwards, so
    ''' the options dictionary matters only once. Every language other than C# gets the VB provider.
    ''' </summary>
    Private Function GetCompiler(nLanguage As mdScriptEngine.enLanguage) As CodeDomProvider
        Dim oProviderOptions As New Dictionary(Of String, String)

        Select Case nLanguage
            Case mdScriptEngine.enLanguage.CSharp
                Static oCodeProvider_CSharp As New mimevel.NetCore.Compatibility.Microsoft.CSharp.CSharpCodeProvider(oProviderOptions)
                Return oCodeProvider_CSharp
            Case Else
                Static oCodeProvider_VB As New mimevel.NetCore.Compatibility.Microsoft.VisualBasic.VBCodeProvider(oProviderOptions)
                Return oCodeProvider_VB
        End Select
    End Function
    ''' <summary>
    ''' Languages other than the two listed get Nothing, so the temp file name then has no
    ''' extension.
    ''' </summary>
    Private Function GetFileExtension(nLanguage As mdScriptEngine.enLanguage) As String
        Select Case nLanguage
            Case mdScriptEngine.enLanguage.CSharp
                Return ".cs"
            Case mdScriptEngine.enLanguage.VBNet
                Return ".vb"
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' The option string is built by appending pieces. For C# it starts as Nothing, which &amp;=
    ''' treats as empty.
    ''' </summary>
    Private Function GetCompilerParameters(strFileName As String, arrSourceFiles As String(), oOutListScriptReferences As List(Of String), oLanguage As mdScriptEngine.enLanguage) As CompilerParameters
        Dim CP As New CompilerParameters()
        CP.GenerateExecutable = False
        CP.TreatWarningsAsErrors = False
        Dim strPath As String = IO.Path.GetDirectoryName(mdAutoUpdate.CurrentExePath())
        If oLanguage = mdScriptEngine.enLanguage.VBNet Then
            ' Only VB gets /nowarn and a library path pointing at the executable's folder.
            CP.CompilerOptions = " /nowarn /libpath:""" & strPath & """"
        End If
        ' Debugging mode turns on debug information and leaves out /optimize.
        If AllowScriptDebugging Then
            CP.IncludeDebugInformation = True
        Else
            CP.CompilerOptions &= " /optimize "
            CP.IncludeDebugInformation = False
        End If
        ' This debug flag keeps the compiler temp files in TEMP and forces debug information, even
        ' when debugging is otherwise off.
        If mdTools.GetDebugFlag("EAGENTUR_SCRIPT_KEEP_TEMP_FILES") = "true" Then
            CP.TempFiles = New TempFileCollection(System.Environment.GetEnvironmentVariable("TEMP"), True)
            CP.IncludeDebugInformation = True
        End If
        If oLanguage = mdScriptEngine.enLanguage.CSharp Then
            CP.CompilerOptions &= " /imports:eAgentur /imports:eAgentur.ExtensionMethods /imports:eAgentur.xtbl /imports:mimevel.common.Exceptions"
        ElseIf oLanguage = mdScriptEngine.enLanguage.VBNet Then
            CP.CompilerOptions &= " /imports:eAgentur /optioninfer+ /imports:eAgentur.ExtensionMethods /imports:mimevel.NetCore.Compatibility.Microsoft.VisualBasic.Interaction /imports:eAgentur.xtbl /imports:mimevel.common.Exceptions"
        End If


        ' The DLL is written to disk at strFileName, which is the path the cache and the later
        ' file check use.
        CP.GenerateInMemory = False
        CP.OutputAssembly = strFileName ' The Name and location of the assembly to be created
        CP.CompilerOptions &= " /define:WINDOWS"

        ' The entry and executing assemblies are referenced first, together with their resolvable
        ' dependencies.
        AddAllAssemblies(CP, Assembly.GetEntryAssembly(), oLanguage)
        AddAllAssemblies(CP, Assembly.GetExecutingAssembly(), oLanguage)
        ' Matches lines that begin with ' or // followed by "Reference" or "References", a space
        ' and the rest of the line. Multiline makes ^ and $ work per line, which leaves a trailing
        ' CR behind.
        Dim rgScriptReference As New Regex("^(?:'|//)References? (.+)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        For Each strCode As String In arrSourceFiles
            For Each oReference As Match In rgScriptReference.Matches(strCode)
                ' For example, 'Reference "Foo.dll", yields Foo.dll once quotes, commas and the CR
                ' are trimmed from both ends.
                Dim strReference As String = oReference.Groups(1).Value.Trim({""""c, ","c, ControlChars.Cr})
                ' A bare name without a directory separator is taken from the SharedLibraries
                ' folder when the file exists there. Any other value is passed to the compiler as
                ' written.
                If Not strReference.Contains(Path.DirectorySeparatorChar) AndAlso File.Exists(mdTools.FixPath(String.Format("%datapath%{0}SharedLibraries{1}", Path.DirectorySeparatorChar, Path.DirectorySeparatorChar) & strReference)) Then
                    strReference = mdTools.FixPath(String.Format("%datapath%{0}SharedLibraries{1}{2}", Path.DirectorySeparatorChar, Path.DirectorySeparatorChar, strReference))
                End If
                CP.ReferencedAssemblies.Add(strReference)
                oOutListScriptReferences.Add(strReference)
            Next
        Next
        Return CP
    End Function

    ''' <summary>
    ''' Maps a DLL name to the path it was loaded from, or to Nothing if the file was missing or
    ''' loading failed.
    ''' </summary>
    Private loadedScriptCodeReferencedAssemblies As New Dictionary(Of String, String)
    Private Sub AddCommonAssemblyReference(strAssemblyName As String)
        ' The name is recorded before loading, so a failed or missing DLL is not tried again. The
        ' DLL is looked for in the entry assembly's folder.
        If Not loadedScriptCodeReferencedAssemblies.ContainsKey(strAssemblyName) Then
            Dim filename = Path.GetFileNameWithoutExtension(strAssemblyName)
            Try
                Dim assemblyPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & Path.DirectorySeparatorChar & strAssemblyName
                loadedScriptCodeReferencedAssemblies.Add(strAssemblyName, Nothing)
                If IO.File.Exists(assemblyPath) Then
                    Reflection.Assembly.LoadFrom(assemblyPath)
                    loadedScriptCodeReferencedAssemblies(strAssemblyName) = assemblyPath
                End If
            Catch ex As Exception
                LogException("Fehler in LoadMergedAssembly ", ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Adds the root assembly and each of its direct references, but not deeper references.
    ''' </summary>
    Private Sub AddAllAssemblies(par As CompilerParameters, rootAssembly As Assembly, oLanguage As mdScriptEngine.enLanguage)
        If rootAssembly IsNot Nothing Then
            If rootAssembly.Location IsNot Nothing Then
                par.ReferencedAssemblies.Add(rootAssembly.Location)
            End If

            ' Runs CheckAndExtractEmbeddedDlls only on the first call for the whole module.
            If needToCheckExtractedDllVersion Then
                CheckAndExtractEmbeddedDlls()
                needToCheckExtractedDllVersion = False
            End If

            Dim myDirectory = IO.Path.GetDirectoryName(mdGlobals.ExePath)

            For Each assemblyRef In rootAssembly.GetReferencedAssemblies()
                'get the location of the assembly

                If assemblyRef.Name IsNot Nothing AndAlso Not blacklistedAssemblies.Contains(assemblyRef.Name, System.StringComparer.InvariantCultureIgnoreCase) Then
                    ' Resolution runs once per full assembly name, and later calls read the result
                    ' from assemblyCodebaseCache.
                    If Not assemblyCodebaseCache.ContainsKey(assemblyRef.FullName) Then
                        Dim assemblyName As String = assemblyRef.Name & ".dll"
                        If par.ReferencedAssemblies.Contains(assemblyName) Then
                            Continue For
                        End If

                        ' A file with that name relative to the current directory is referenced by
                        ' its bare name and is not cached.
                        If IO.File.Exists(assemblyName) Then


                            par.ReferencedAssemblies.Add(assemblyName)
                        Else
                            Dim filename = assemblyRef.Name.ToLower()
                            Try
                                If Not assemblyCodebaseCache.ContainsKey(assemblyRef.FullName) Then
                                    Diagnostics.Trace.TraceInformation($"try assembly.load('{assemblyRef.FullName}')")
                                    ' The load result is cached as a rooted location, as the bare
                                    ' file name, or as Nothing when the load gave no assembly.
                                    ' Nothing entries are never referenced and never retried.
                                    Dim loadedAssembly As Assembly = SafeCall(Function() Assembly.Load(assemblyRef.FullName))
                                    If loadedAssembly IsNot Nothing Then
                                        If System.IO.Path.IsPathRooted(loadedAssembly.Location) Then
                                            assemblyCodebaseCache.Add(assemblyRef.FullName, loadedAssembly.Location)
                                        Else
                                            assemblyCodebaseCache.Add(assemblyRef.FullName, assemblyName)
                                        End If
                                    Else
                                        assemblyCodebaseCache.Add(assemblyRef.FullName, Nothing)
                                    End If
                                End If
                            Catch ex As Exception
                                ' On an exception a message box is shown and nothing is cached, so
                                ' the next call tries the load again.
                                MessageBox.Show($"failed to load assembly '{assemblyRef.FullName}' error {ex}")
                                Diagnostics.Trace.TraceWarning("Not referencing Assembly {0} because it was not found on disk!", assemblyName)
                            End Try
                        End If
                    End If
                    ' Adds the cached path only if that exact path is missing and no existing
                    ' reference has the same file name. This keeps two copies of one library from
                    ' different folders out of the list.
                    If assemblyCodebaseCache.ContainsKey(assemblyRef.FullName) AndAlso assemblyCodebaseCache(assemblyRef.FullName) IsNot Nothing AndAlso Not par.ReferencedAssemblies.Contains(assemblyCodebaseCache(assemblyRef.FullName)) Then
                        'verify Assembly is not in the Output Path from somewhere else
                        If Not (From x In par.ReferencedAssemblies.Cast(Of Object)()
                                Where ExtensionMethods.EqualsCI(IO.Path.GetFileNameWithoutExtension(CStr(x)), assemblyRef.Name)
                                Select x).Any Then
                            par.ReferencedAssemblies.Add(assemblyCodebaseCache(assemblyRef.FullName))
                        Else
                            Diagnostics.Trace.WriteLine("Not adding assembly " & assemblyRef.FullName & " because it already exists")
                        End If
                    End If
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Cleared after the first AddAllAssemblies call on a non-null assembly.
    ''' </summary>
    Private needToCheckExtractedDllVersion As Boolean = True

    ''' <summary>
    ''' Maps a full assembly name to the path or bare file name used as a reference, or to Nothing
    ''' when it could not be loaded.
    ''' </summary>
    Private assemblyCodebaseCache As New Dictionary(Of String, String)
    Public Sub CheckAndExtractEmbeddedDlls()
    End Sub

    ''' <summary>
    ''' Assemblies that are never added as script references. AddAllAssemblies checks this set with
    ''' a case-insensitive linear Contains, so the set's own ordering and case rules play no part.
    ''' </summary>
    Private blacklistedAssemblies As New System.Collections.Generic.SortedSet(Of String)(New String() {
        "microsoft.mshtml",
        "eagentur.security.multisign",
        "eagentur.processdesigner",
        "jbig2decoder",
        "interop",
        "txtextcontrol",
        "txtextcontrol.server",
        "txtextcontrol.windows.forms",
        "System.Diagnostics.EventLog",
        "System.Threading.Tasks",
        "System.Net.WebSockets",
        "nunit",
        "mscorlib",
        "System.Private.CoreLib",
        "System.Configuration.Install",
        "System.Data.OracleClient",
        "System.Runtime.Remoting",
        "System.Runtime.Serialization.Formatters.Soap",
        "System.Web.Extensions.Design",
        "System.Web.Extensions",
        "System.Web.Mobile",
        "System.Web.RegularExpressions",
        "System.Web.Services",
        "System.Workflow.Activities",
        "System.Workflow.ComponentModel",
        "System.Workflow.Runtime",
        "GrapeCity.ActiveReports.Design.Win",
        "GrapeCity.ActiveReports.Export.Excel",
        "GrapeCity.ActiveReports.Export.Html",
        "GrapeCity.ActiveReports.Export.Image",
        "GrapeCity.ActiveReports.Export.Pdf",
        "GrapeCity.ActiveReports.Export.Word",
        "GrapeCity.ActiveReports.Viewer.Win",
        "System.Data.OracleClient",
        "System.Deployment",
        "System.Messaging",
        "System.Runtime.Remoting",
        "System.Runtime.Serialization.Formatters.Soap",
        "System.Web.Services",
        "System.Workflow.Activities",
        "System.Workflow.ComponentModel",
        "System.Workflow.Runtime",
        "System.Configuration.Install",
        "TallComponents.PDF.Rasterizer"
    })

    ''' <summary>
    ''' True when a debugger is attached, the EAGENTUR_SCRIPT_DEBUG flag is "true", or DevDomain
    ''' returns true. It selects both the file-based compile path and the debug compiler options.
    ''' </summary>
    Private ReadOnly Property AllowScriptDebugging As Boolean
        Get
            Return Debugger.IsAttached OrElse mdTools.GetDebugFlag("EAGENTUR_SCRIPT_DEBUG") = "true" OrElse mdTools.DevDomain()
        End Get
    End Property
End Module
